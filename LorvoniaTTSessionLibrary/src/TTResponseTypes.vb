' Response types for point (hot spot) and numeric answers, plus a small point record used in
' reporting. When a response cannot be parsed, it keeps the raw text and marks itself Invalid, and
' its Response, ReportResponse and StoredResponse then return that raw text instead of a value.
' HotSpotResponse round-trips as an "x|y" string, while NumericResponse accepts numbers written in
' several cultures.
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Newtonsoft.Json

Public Class HotSpotResponse
    Inherits TTResponse

    Shared _DefaultCulture As CultureInfo = CultureInfo.InvariantCulture
    Shared _CommaCulture As New CultureInfo("fr-FR")

    Dim _invalidResponse As String = Nothing

    Private _NumericStyle As NumberStyles = NumberStyles.Float

    Friend Point As PointF = New PointF
    Friend Group As HotSpotGroup = Nothing
    Private Const responseDisplay As String = "( {0}, {1} )"

    ''' <summary>
    ''' Parses "x|y" into the point; a missing part or non-numeric text throws inside the Try, which
    ''' marks the response invalid and keeps the original string.
    ''' </summary>
    Public Sub SetPointResponse(response As String)

        Try

            Dim vals = Split(response, "|")
            Point = New PointF(vals(0), vals(1))
            Invalid = False

        Catch ex As Exception
            Invalid = True
            _invalidResponse = response
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new PointResponse holding a copy of the point, since PointF is a structure,
    ''' together with the responder's device ID, or Nothing when there is no responder.
    ''' </summary>
    Public ReadOnly Property PointResponse() As PointResponse

        Get
            Dim pr = New PointResponse(Point)
            pr.DeviceId = Responder?.DeviceID
            Return pr
        End Get
    End Property

    Public Property X As Single
        Get
            Return Point.X
        End Get
        Set(value As Single)
            ' Point is a field, so setting one of its members updates it in place.
            Point.X = value
        End Set
    End Property

    Public Property Y As Single
        Get
            Return Point.Y
        End Get
        Set(value As Single)
            Point.Y = value
        End Set
    End Property


    Public Overrides Property Response() As String
        Get

            If Invalid Then Return _invalidResponse

            ' A valid hot-spot answer shows only the localized Responded text, not its
            ' coordinates.
            Return My.Resources.Localization.Responded
        End Get
        Friend Set(ByVal Value As String)
            SetPointResponse(Value)
        End Set

    End Property

    Public Overrides ReadOnly Property ReportResponse As String
        Get
            If Invalid Then Return _invalidResponse
            If State = TTValueType.Correct Then
                Return My.Resources.Localization.Correct
            Else
                If State = TTValueType.Incorrect Then
                    Return My.Resources.Localization.Incorrect
                Else
                    Return My.Resources.Localization.Responded
                End If
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property StoredResponse As String
        Get
            If Invalid Then
                Return _invalidResponse
            Else
                ' Same "x|y" form that SetPointResponse parses.
                Return Point.X & "|" & Point.Y
            End If

        End Get
    End Property
End Class
Public Class NumericResponse
    Inherits TTResponse

    Shared _DefaultCulture As CultureInfo = CultureInfo.InvariantCulture
    Shared _CommaCulture As New CultureInfo("fr-FR")

    Dim _response As Double = 0

    Dim _invalidResponse As String = Nothing

    Private _NumericStyle As NumberStyles = NumberStyles.Float


    Public Overrides Property Response() As String
        Get

            If Invalid Then Return _invalidResponse

            Return _response
        End Get
        Friend Set(ByVal Value As String)
            _invalidResponse = Nothing
            ' Parsing tries the thread's culture, then the invariant culture, then French.
            ' NumberStyles.Float allows no thousands separators, so under an English culture "3,5"
            ' fails the first two attempts and parses as 3.5 in fr-FR.
            If Double.TryParse(Value, _NumericStyle, Thread.CurrentThread.CurrentCulture, _response) Then
                Invalid = False
            Else

                If Double.TryParse(Value, _NumericStyle, _DefaultCulture, _response) Then
                    Invalid = False
                Else
                    If Double.TryParse(Value, _NumericStyle, _CommaCulture, _response) Then
                        Invalid = False
                    Else
                        ' The raw text is kept for display only when all three attempts fail.
                        _invalidResponse = Value
                        Invalid = True
                    End If
                End If

            End If

        End Set

    End Property

    ''' <summary>
    ''' Excluded from Json.NET serialization; it returns the same text as Response.
    ''' </summary>
    <JsonIgnore>
    Public Overrides ReadOnly Property ReportResponse As String
        Get
            Return Response
        End Get
    End Property
End Class

''' <summary>
''' A plain point with a device ID; X and Y edit this object's own copy of the point.
''' </summary>
Public Class PointResponse

    Public DeviceId As String

    Private _point As New PointF

    Sub New()

    End Sub

    Public Sub New(point As PointF)
        Me._point = point
    End Sub

    Public ReadOnly Property InnerPoint As PointF
        Get
            Return _point
        End Get
    End Property

    Public Property X As Single
        Get
            Return _point.X
        End Get
        Set(value As Single)
            _point.X = value
        End Set
    End Property

    Public Property Y As Single
        Get
            Return _point.Y
        End Get
        Set(value As Single)
            _point.Y = value
        End Set
    End Property
End Class
