' Stateless helpers for the library: they read XML attribute text and loose string values, map
' standard header names to and from their enum, and copy directory trees and single files. They
' also rewrite image paths and editor attributes in HTML, turn images into Base64 text, pack a
' sorted key/value list into a delimited string and back, and fill numbered placeholders in
' localized messages. The only shared data is the FieldName table. GetFieldName and
' LookupFieldName both index it by the header enum's numeric value, so the table order and the
' enum order have to stay in step.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text.RegularExpressions

Module Common
    Friend Const DEBOUNCE% = 10
    ''' <summary>
    ''' A missing attribute (Nothing) gives Nothing instead of throwing, so callers can tell an
    ''' absent attribute from an empty one.
    ''' </summary>
    Function GetAttrValue(oNode As Xml.XmlAttribute) As String
        If oNode Is Nothing Then
            GetAttrValue = Nothing
        Else
            GetAttrValue = oNode.Value
        End If

    End Function

    Public Function GetDouble(sValue As String) As Double
        Try
            GetDouble = Val(sValue)
        Catch ex As Exception
            GetDouble = 0
        End Try
    End Function

    ''' <summary>
    ''' The value is trimmed and upper-cased before comparing, so " true " and "True" give True.
    ''' Nothing, "1", "yes" and any other text give False.
    ''' </summary>
    Function ReadBoolean(sValue As String) As Boolean
        If sValue Is Nothing Then
            ReadBoolean = False
        ElseIf UCase(sValue.Trim) = "TRUE" Then
            ReadBoolean = True
        Else
            ReadBoolean = False
        End If

    End Function

    ''' <summary>
    ''' Uses the enum's numeric value as an index into FieldName, so a value past the table's upper
    ''' bound throws IndexOutOfRangeException.
    ''' </summary>
    Public Function GetFieldName(iField As TTStandardHeaders) As String
        GetFieldName = FieldName(iField)
    End Function

    ''' <summary>
    ''' Exact, case-sensitive scan from index 1, so the blank entry at 0 is never matched. For
    ''' example, "email" returns 7 cast to the enum, while "Email" falls through to Custom.
    ''' </summary>
    Public Function LookupFieldName(sField As String) As TTStandardHeaders
        Dim i As Int32
        For i = 1 To UBound(FieldName)

            If FieldName(i) = sField Then
                LookupFieldName = i
                Exit Function
            End If
        Next

        Return TTStandardHeaders.Custom
    End Function


    ''' <summary>
    ''' Position n holds the text for header value n, with 0 left blank. Inserting an entry shifts
    ''' every later mapping.
    ''' </summary>
    Public FieldName() As String = {"", "firstname", "lastname", "votingweight", "initialpoints",
                             "userid", "deviceid", "email", "lorvoniaid", "lmsid", "activelicense", "licenseexpiration"}

    ' This function will recursively copy a directory to a new
    ' location.
    Friend Sub CopyDirectory(sSource As String, sPath As String)

        ' This part copies all the files
        ' from the source directory to the
        ' target directory.
        If Not Directory.Exists(sPath) Then
            Directory.CreateDirectory(sPath)
        End If
        Dim sFilePath As String
        Dim sDestinationFilePath As String
        ' Files are copied before subfolders are recursed into. File.Copy is called without
        ' overwrite, so a same-named file already in the target throws IOException and leaves the
        ' copy half done.
        Dim sDirectories() As String = Directory.GetFiles(sSource)
        For Each sFilePath In sDirectories
            sDestinationFilePath = System.IO.Path.Combine(sPath, System.IO.Path.GetFileName(sFilePath))
            File.Copy(sFilePath, sDestinationFilePath)

        Next


        ' The second part of this sub is a 
        ' recursive function call for the subfolders.
        ' It will pass this current subfolder to the
        ' sub so it can create it and then copy all
        ' the files from this directory to the new
        ' subfolder.

        Dim sDirs() As String = Directory.GetDirectories(sSource)
        ' Each subfolder maps to a same-named folder under sPath, so source\a\b becomes
        ' target\a\b; the recursive call creates it first.
        For Each sFilePath In sDirs
            sDestinationFilePath = Path.Combine(sPath, Path.GetFileName(sFilePath))
            CopyDirectory(sFilePath, sDestinationFilePath)

        Next

    End Sub

    ''' <summary>
    ''' sPath is joined to the relative name by plain concatenation, so it must end in a backslash.
    ''' With "C:\out\" and "img\a.png", this creates C:\out\img\ and copies to C:\out\img\a.png,
    ''' overwriting any existing file. Only "\" separates folders.
    ''' </summary>
    Friend Function CopyFile(sSource As String, sPath As String, sFileName As String) As Boolean
        Dim sTempName As String = String.Empty
        Dim sNames() As String
        'Check if file name has a path in it
        sNames = Strings.Split(sFileName, "\")
        Try


            ' The loop stops at Length - 2 so the last segment, the file name, is not made into a
            ' folder. A bare name gives one segment and creates nothing.
            For i As Integer = 0 To sNames.Length - 2
                sTempName &= sNames(i) & "\"
                If Not Directory.Exists(sPath & sTempName) Then
                    Directory.CreateDirectory(sPath & sTempName)
                End If
            Next
            ' IOException, such as a locked or missing file, returns False. Other exceptions, for
            ' example UnauthorizedAccessException, are rethrown.
            File.Copy(sSource, sPath & sFileName, True)
        Catch ex As IO.IOException
            Return False
        Catch ex As Exception
            Throw

        End Try
        Return True
    End Function

    Friend Function ConvertImagePathsToFull(sHTML As String, workingPath As String) As String
        'Convert the image path in the html to point
        'to this working path
        If Not String.IsNullOrEmpty(workingPath) Then
            Try
                Dim _uri As New Uri(workingPath & "images/")
                Dim sPath = "src=" & Chr(34) & _uri.AbsoluteUri
                ' Matches images\ and images/ after src=" so both separator styles are rewritten;
                ' the match is case-sensitive.
                Dim rgx = New Regex("src=" & Chr(34) & "images(\\|/)") ' replace all images paths
                sHTML = rgx.Replace(sHTML, sPath)
            Catch ex As Exception

            End Try
        End If

        Return sHTML
    End Function

    ''' <summary>
    ''' Null or empty input returns String.Empty. For each attribute, text from its leading space
    ''' through the closing quote of its value is removed and the rest of the tag is kept. For
    ''' example, &lt;img src="a" _mce_src="a"&gt; becomes &lt;img src="a"&gt;.
    ''' </summary>
    Public Function RemoveMCETags(html As String) As String
        'Removes the MCE tags from the html
        If Not String.IsNullOrEmpty(html) Then
            Dim sTemp As String = html
            ' The leading space makes only a whole attribute name match. Because the test is
            ' iStart > 0, a match at position 0 is not removed.
            Dim iStart As Integer = sTemp.IndexOf(" _mce_src=" & Chr(34), 0, StringComparison.CurrentCultureIgnoreCase)
            Dim iEnd As Integer
            If iStart > 0 Then
                ' Offset 11 is the length of the space, "_mce_src=" and the opening quote, so this
                ' finds the closing quote. This step runs once per call, whereas _mce_style below
                ' loops.
                iEnd = sTemp.IndexOf(Chr(34), iStart + 11)
                If iEnd >= 0 Then
                    sTemp = sTemp.Remove(iStart, iEnd - iStart + 1)
                End If
            End If
            iStart = sTemp.IndexOf(" _mce_style=" & Chr(34), StringComparison.CurrentCultureIgnoreCase)
            ' Offset 13 skips the space, "_mce_style=" and the opening quote. Each pass searches
            ' again from the start of the shortened string, and an attribute with no closing quote
            ' ends the loop.
            Do While iStart > 0
                iEnd = sTemp.IndexOf(Chr(34), iStart + 13)
                If iEnd < 0 Then Exit Do
                sTemp = sTemp.Remove(iStart, iEnd - iStart + 1)
                iStart = sTemp.IndexOf(" _mce_style=" & Chr(34), StringComparison.CurrentCultureIgnoreCase)
            Loop

            Return sTemp
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match: ".JPG", ".jpeg", ".tiff" and any unknown extension all fall to
    ''' Case Else and give PNG.
    ''' </summary>
    Public Function GetImageFormat(extension As String) As ImageFormat
        Select Case extension
            Case ".jpg"
                Return ImageFormat.Jpeg
            Case ".bmp"
                Return ImageFormat.Bmp
            Case ".png"
                Return ImageFormat.Png
            Case ".gif"
                Return ImageFormat.Gif
            Case ".tif"
                Return ImageFormat.Tiff
            Case ".ico"
                Return ImageFormat.Icon
            Case Else
                Return ImageFormat.Png
        End Select
    End Function

    ''' <summary>
    ''' ToArray returns the whole stream whatever its position, i.e. the image encoded in the
    ''' requested format, and those bytes are Base64 encoded.
    ''' </summary>
    Public Function BitmapToBase64StringAsFormat(bitmap As Bitmap, format As ImageFormat) As String
        Dim base64string As String = String.Empty
        Dim mss As New MemoryStream
        bitmap.Save(mss, format)
        mss.Position = 0
        Dim bytes As Byte() = mss.ToArray
        mss.Close()
        base64string = Convert.ToBase64String(bytes)
        bytes = Nothing
        Return base64string
    End Function

    ''' <summary>
    ''' The file bytes are encoded as they are, without decoding the image, so the result keeps the
    ''' file's own format.
    ''' </summary>
    Public Function ImageFileToBase64String(fileName As String) As String
        Dim bytes As Byte() = File.ReadAllBytes(fileName)
        Return Convert.ToBase64String(bytes)
    End Function

    Public Function IconToBase64String(ByVal icoIcon As Icon) As String

        Dim base64string As String = String.Empty
        Dim mss As New MemoryStream
        icoIcon.Save(mss)
        mss.Position = 0
        Dim bytes As Byte() = mss.ToArray
        mss.Close()
        base64string = Convert.ToBase64String(bytes)
        bytes = Nothing
        Return base64string

    End Function

    ''' <summary>
    ''' SortedList yields keys in sorted order, so insertion order does not matter: {b=2, a=1} with
    ''' "=" and ";" gives "a=1;b=2". Separators inside keys or values are not escaped.
    ''' </summary>
    Public Function WriteMetadata(source As SortedList(Of String, String), valueSeperator As String, itemSeperator As String) As String
        Dim returnValue As String = String.Empty
        For Each item_key As String In source.Keys
            If Not String.IsNullOrEmpty(returnValue) Then
                returnValue &= itemSeperator
            End If
            returnValue &= item_key & valueSeperator & source.Item(item_key)
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Inverse of WriteMetadata, so "a=1;b=2" gives {a:1, b:2}. Items without the value separator
    ''' are skipped, including the single empty item an empty string splits into. A repeated key
    ''' keeps its last value, and "a=1=2" keeps only "1".
    ''' </summary>
    Public Function ReadMetadata(source As String, valueSeperator As String, itemSeperator As String) As SortedList(Of String, String)
        Dim returnValue As New SortedList(Of String, String)
        Dim sItems As String() = Split(source, itemSeperator)
        Dim sItem As String()
        For Each item As String In sItems
            sItem = Split(item, valueSeperator)
            If sItem.Length > 1 Then
                If returnValue.ContainsKey(sItem(0)) Then
                    returnValue.Item(sItem(0)) = sItem(1)
                Else
                    returnValue.Add(sItem(0), sItem(1))
                End If
            End If
        Next
        Return returnValue

    End Function

    ''' <summary>
    ''' Plain text replacement rather than String.Format, so "{1} left" with "X" gives "X left". A
    ''' Nothing message throws NullReferenceException.
    ''' </summary>
    Public Function DisplayString(message As String, param1 As String) As String
        Return message.Replace("{1}", param1)
    End Function

    Public Function DisplayString(message As String, param1 As String, param2 As String) As String
        ' Replacements run in order, so a param1 containing "{2}" is itself replaced by param2.
        Return message.Replace("{1}", param1).Replace("{2}", param2)
    End Function

    Public Function DisplayString(message As String, param1 As String, param2 As String, param3 As String) As String
        Return message.Replace("{1}", param1).Replace("{2}", param2).Replace("{3}", param3)
    End Function

End Module
