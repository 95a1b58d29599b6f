''' <summary>
''' Represents an educational standard that is identified by an ID string or, when it has none, by
''' its text, and labelled with a source. The Equals overloads and the = operator all apply one
''' rule: compare IDs ignoring case when the other standard has an ID, and otherwise compare text.
''' </summary>
Public Class TTStandard
	Implements IEquatable(Of TTStandard)

	Public ID As String
	Public Text As String
	Public Source As String

	Public Shared AcademicBenchmarks As String = "Academic Benchmarks"
	Public Shared Custom As String = "Custom"

	Public Sub New(sGUID As String, sText As String, Optional sSource As String = "")
		' An empty source defaults to Custom.
		If sSource = String.Empty Then sSource = Custom
		' An empty-GUID string is stored as an empty ID, so it counts as having no ID during
		' comparison.
		If sGUID = ShowGUID(Guid.Empty) Then sGUID = String.Empty
		ID = sGUID
		Text = sText
		Source = sSource
	End Sub

	Public Overloads Function Equals(other As TTStandard) As Boolean Implements IEquatable(Of TTStandard).Equals
		If other Is Nothing Then Return False
		' Only the other standard's ID decides which comparison is used.
		If other.ID IsNot Nothing AndAlso other.ID <> String.Empty Then
			If UCase(ID) = UCase(other.ID) Then
				Return True
			Else
				Return False
			End If
		Else
			If Text = other.Text Then
				Return True
			Else
				Return False
			End If
		End If
	End Function

	Public Overrides Function Equals(obj As Object) As Boolean
		Dim oStandard As TTStandard = TryCast(obj, TTStandard)
		If oStandard IsNot Nothing Then
			' The = operator ends up calling oStandard.Equals(Me), so the rule is applied with Me
			' as the other standard.
			Return (oStandard = Me)
		Else
			Return False
		End If
	End Function

	' Equality may match by ID or by text, so no field-based hash agrees with it; all standards share one.
	Public Overrides Function GetHashCode() As Integer
		Return 0
	End Function

	Public Shared Operator =(oFirst As TTStandard, oSecond As TTStandard) As Boolean
		' Two Nothing operands are equal, and Nothing never equals an instance.
		If oFirst Is Nothing Then Return oSecond Is Nothing
		Return oFirst.Equals(oSecond)
	End Operator
	Public Shared Operator <>(oFirst As TTStandard, oSecond As TTStandard) As Boolean
		Return Not (oFirst = oSecond)
	End Operator
End Class
