' Base wager type and factory. LoadWager reads a wagering element and builds an OriginalWager for
' an originalwager child or a generic TTWager for anything else. The generic one applies no wager,
' scoring responses unchanged, and keeps the element's raw XML so Save writes it back as read.
Imports System.Xml

Public Class TTWager

    Private Const UNKNOWN_WAGER_NAME As String = "Unknown Wager"


    ''' <summary>
    ''' Returns Nothing for an empty wagering element or when its first non-whitespace child is not
    ''' an element; in every case the reader ends just past the wagering end tag.
    ''' </summary>
    Public Shared Function LoadWager(srData As XmlReader) As TTWager
        Dim twager As TTWager = Nothing
        If srData.IsEmptyElement Then
            srData.Read() ' Move past this element
            Return Nothing
        End If
        srData.Read()
        EatWhiteSpace(srData)
        If srData.NodeType = XmlNodeType.Element Then
            Select Case srData.Name
                Case "originalwager"
                    twager = New OriginalWager(Nothing)
                    twager.Load(srData)
                Case Else
                    twager = New TTWager
                    twager.Load(srData)
            End Select
        End If
        While (Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "wagering"))
            DestroyUnknownNode(srData)
        End While
        srData.Read()
        Return twager
    End Function


    Public Overridable ReadOnly Property Name As String
        Get
            Return UNKNOWN_WAGER_NAME
        End Get
    End Property

    Public Property Text As String = String.Empty
    ''' <summary>
    ''' Sets are dropped and every device reads 0.
    ''' </summary>
    Default Public Overridable Property Wager(sDeviceID As String) As Double
        Get

            Return 0
        End Get
        Set(value As Double)

        End Set
    End Property

    Protected _question As TTQuestion = Nothing
    Private _wagerXML As String = String.Empty

    Public Sub SetQuestion(question As TTQuestion)
        _question = question
    End Sub

    Public Overridable Function Score(oResponse As TTResponse) As Double

        Return oResponse.Points
    End Function
    Public Overridable Sub Load(srData As XmlReader)
        _wagerXML = srData.ReadOuterXml
    End Sub

    Public Overridable Sub Save(sbData As XmlWriter)
        sbData.WriteRaw(_wagerXML)
    End Sub

    Public Overridable Sub DeleteWager(deviceId As String)

    End Sub

End Class
