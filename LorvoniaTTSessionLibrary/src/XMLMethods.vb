' Helpers for the XmlReader loops and XmlWriter calls used by the file loaders and savers. The
' readers expect the reader on an element's start tag and leave it past that element, so callers
' can loop until their own end tag. Empty elements yield a default value. The writers emit empty
' elements for empty strings and replace characters XML cannot hold. Dates go through one fixed
' pattern in both directions.
Imports System.Text
Imports System.Xml
Module XMLMethods
    ''' <summary>
    ''' Month/day/year with 12-hour time and an AM/PM marker; slash and colon are escaped so they
    ''' stay literal whatever the culture's separators are.
    ''' </summary>
    Private Const TT_DATE_FORMAT As String = "M\/d\/yyyy h\:mm\:ss tt"

    ''' <summary>
    ''' Both functions return the input unchanged, because XmlWriter escapes text itself when
    ''' writing.
    ''' </summary>
    Public Function XMLEscape(ByVal sXML As String) As String
        Return sXML
    End Function

    Public Function XMLUnEscape(ByVal sInputString As String) As String
        Return sInputString
    End Function


    Public Sub EatWhiteSpace(ByVal srData As XmlReader)
        Do While (srData.NodeType = XmlNodeType.Whitespace)
            srData.Read()
        Loop
    End Sub


    ''' <summary>
    ''' Skips whatever the reader is on: an element with its whole subtree, or any other node with
    ''' one Read. At NodeType None the reader has no current node, and throwing stops callers' loops
    ''' that would otherwise never reach their end tag.
    ''' </summary>
    Public Sub DestroyUnknownNode(ByVal srdata As XmlReader)
        If (srdata.NodeType = XmlNodeType.Element) Then
            srdata.ReadOuterXml()
        ElseIf (srdata.NodeType = XmlNodeType.Whitespace) Then
            srdata.Read()
        ElseIf (srdata.NodeType = XmlNodeType.Attribute) Then
            srdata.Read()
        ElseIf (srdata.NodeType = XmlNodeType.EndElement) Then
            srdata.Read()
        ElseIf (srdata.NodeType = XmlNodeType.None) Then
            Throw New Exception(My.Resources.Localization.XMLParsingError)
        Else
            srdata.Read()
        End If
    End Sub

    Public Sub WriteAttribute(ByVal xWriter As XmlWriter, ByVal sName As String, ByVal sValue As String)
        xWriter.WriteAttributeString(sName, sValue)
    End Sub

    ''' <summary>
    ''' An empty element gives an empty string after one Read; otherwise the content is read and the
    ''' reader lands past the end tag.
    ''' </summary>
    Public Function ReadXMLString(ByVal srData As XmlReader) As String
        Dim retVal As String

        If Not (srData.IsEmptyElement) Then
            Try
                retVal = srData.ReadElementContentAsString()
            Catch ex As Exception
                DestroyUnknownNode(srData)
                retVal = 0
            End Try
            Return retVal
        End If
        srData.Read()
        Return ""
    End Function

    ''' <summary>
    ''' The numeric readers return 0 for an empty element or for content that fails to parse.
    ''' </summary>
    Public Function ReadXMLInteger(ByVal srData As XmlReader) As Integer
        Dim retVal As Integer

        If Not (srData.IsEmptyElement) Then
            Try
                retVal = srData.ReadElementContentAsInt()
            Catch ex As Exception
                DestroyUnknownNode(srData)
                retVal = 0
            End Try
            Return retVal
        End If
        srData.Read()
        Return 0
    End Function

    Public Function ReadXMLLong(ByVal srData As XmlReader) As Long
        Dim retVal As Long

        If Not (srData.IsEmptyElement) Then
            Try
                retVal = srData.ReadElementContentAsLong()
            Catch ex As Exception
                DestroyUnknownNode(srData)
                retVal = 0
            End Try
            Return retVal
        End If
        srData.Read()
        Return 0
    End Function

    Public Function ReadXMLDouble(ByVal srData As XmlReader) As Double
        Dim retVal As Double
        If Not (srData.IsEmptyElement) Then
            Try
                retVal = srData.ReadElementContentAsDouble()
            Catch ex As Exception
                DestroyUnknownNode(srData)
                retVal = 0
            End Try
            Return retVal
        End If
        srData.Read()
        Return 0
    End Function

    ''' <summary>
    ''' Content is converted with Visual Basic's string-to-Boolean rules, so "True" as written by
    ''' ConditionalNode reads back as True.
    ''' </summary>
    Public Function ReadXMLBoolean(ByVal srData As XmlReader) As Boolean
        Dim retVal As Boolean
        If Not (srData.IsEmptyElement) Then
            Try
                retVal = srData.ReadElementContentAsString()
            Catch ex As Exception
                DestroyUnknownNode(srData)
                retVal = False
            End Try
            Return retVal
        End If
        srData.Read()
        Return False
    End Function

    ''' <summary>
    ''' Any empty or unparseable date falls back to the current time instead of failing.
    ''' </summary>
    Public Function ReadXMLDate(ByVal srData As XmlReader) As Date
        If Not (srData.IsEmptyElement) Then
            Try
                Dim sTime As String = XMLUnEscape(ReadXMLString(srData))
                Return Date.ParseExact(sTime, TT_DATE_FORMAT, Nothing)
            Catch ex As Exception
                Return Now()
            End Try
        End If
        srData.Read()
        Return Now()
    End Function

    ''' <summary>
    ''' Keeps tab, line feed, carriage return and characters in the XML 1.0 allowed ranges, and
    ''' replaces every other character with "$"; e.g. character code 1 between "a" and "b" gives
    ''' "a$b".
    ''' </summary>
    Private Function RemoveIllegalXMLCharacters(content As String) As String
        Dim textOut As New System.Text.StringBuilder
        Dim cKnowChar As Integer

        If content Is Nothing OrElse content = String.Empty Then
            Return String.Empty
        End If

        Try
            For i As Integer = 0 To content.Length - 1
                cKnowChar = AscW(content(i))

                If (cKnowChar = &H9) _
                    OrElse (cKnowChar = &HA) _
                    OrElse (cKnowChar = &HD) _
                    OrElse ((cKnowChar >= &H20) AndAlso (cKnowChar <= &HD7FF)) _
                    OrElse ((cKnowChar >= &HE000) AndAlso (cKnowChar <= &HFFFD)) _
                    OrElse ((cKnowChar >= &H10000) AndAlso (cKnowChar <= &H10FFFF)) Then
                    textOut.Append(content(i))
                Else
                    textOut.Append("$")
                End If
            Next

        Catch ex As Exception
            Debug.Print("Stop")
        End Try

        Return textOut.ToString
    End Function

    Public Sub SimpleNode(ByRef xWriter As XmlWriter, ByVal sName As String, ByVal sValue As String)
        ' Null or empty becomes an empty element, which the Read helpers see as IsEmptyElement and
        ' turn into their default value.
        If (sValue Is Nothing) OrElse (sValue = String.Empty) Then
            xWriter.WriteStartElement(sName)
            xWriter.WriteEndElement()
        Else
            xWriter.WriteElementString(sName, RemoveIllegalXMLCharacters(sValue))
        End If
    End Sub

    ''' <summary>
    ''' Writes nothing at all for null or empty, so the element is absent on reload.
    ''' </summary>
    Public Sub ConditionalNode(ByRef xWriter As XmlWriter, ByVal sName As String, ByVal sValue As String)
        If (sValue Is Nothing) OrElse (sValue = String.Empty) Then
            Exit Sub
        End If
        SimpleNode(xWriter, sName, sValue)
    End Sub

    ''' <summary>
    ''' Writes the element, as "True", only for a true value.
    ''' </summary>
    Public Sub ConditionalNode(ByRef xWriter As XmlWriter, ByVal sName As String, ByVal bValue As Boolean)
        If Not (bValue) Then
            Exit Sub
        End If
        SimpleNode(xWriter, sName, True)
    End Sub

    Public Function WriteXMLDate(ByVal oDate As Date) As String
        Return oDate.ToString(TT_DATE_FORMAT)
    End Function

    ''' <summary>
    ''' Unlike ReadXMLDate(XmlReader), this throws on text that doesn't match the pattern.
    ''' </summary>
    Public Function ReadXMLDate(ByVal sData As String) As Date
        Return Date.ParseExact(sData, TT_DATE_FORMAT, Nothing)
    End Function
End Module 'XMLMethods
