''' <summary>
''' Holds one named group of participants, optionally tied back to the TTDemographic that made it,
''' plus a selection flag for callers to toggle. TTDemographic gives it the same list instance it
''' keeps, so Participants and the demographic's group share members. DisplayName prefixes the
''' owning demographic's Name when there is one.
''' </summary>
Public Class TTDemographicGroupOption
    Private _name As String
    Private _participants As List(Of TTParticipant)
    Private _demographic As TTDemographic
    Private _isSelected As Boolean = False

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public ReadOnly Property DisplayName() As Object
        Get
            ' With an owner, the group name and the owner's Name are combined through the
            ' DemographicGroupSpecifier format. Without one, the bare name is shown.
            If Not IsNothing(_demographic) Then
                Return DisplayString(My.Resources.Localization.DemographicGroupSpecifier, _name, _demographic.Name)
            End If
            Return _name
        End Get
    End Property

    Public Property Participants() As List(Of TTParticipant)
        Get
            Return _participants
        End Get
        Set(ByVal value As List(Of TTParticipant))
            _participants = value
        End Set
    End Property

    Public ReadOnly Property Demographic As TTDemographic
        Get
            Return _demographic
        End Get
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
        End Set
    End Property

    Public Sub New(name As String, participants As List(Of TTParticipant), Optional demographic As TTDemographic = Nothing)
        _name = name
        _participants = participants
        _demographic = demographic
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
End Class
