Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module HTMLUtilities

	''' <summary>
	''' Resizes only when both width and height differ. If either already matches, the source comes
	''' back untouched. When it does resize, the source is disposed, so callers must use only the
	''' returned image.
	''' </summary>
	Private Function ResizeImage(sourceImage As Image, newWidth As Integer, newHeight As Integer) As Image
		If sourceImage.Width <> newWidth AndAlso sourceImage.Height <> newHeight Then
			Dim resized As New Bitmap(newWidth, newHeight)
			Using graphic As Graphics = Graphics.FromImage(resized)
				graphic.InterpolationMode = Drawing2D.InterpolationMode.Default
				graphic.DrawImage(sourceImage, 0, 0, newWidth, newHeight)
			End Using
			sourceImage.Dispose()
			Return resized
		Else
			Return sourceImage
		End If
	End Function

	''' <summary>
	''' Parses one tag's text, starting at "&lt;", into a name, attributes and style entries, and
	''' writes it back out with Write.
	''' </summary>
	Private Class TagObject

		Private Enum ReadStage
			NONE
			TAG_NAME
			PROPERTY_NAME
			PLAIN_PROPERTY_VALUE
			QUOTE_PROPERTY_VALUE
			SINGLE_QUOTE_PROPERTY_VALUE
		End Enum

		Public Name As String
		Public Properties As Dictionary(Of String, String) = New Dictionary(Of String, String)()
		Public Styles As Dictionary(Of String, String) = New Dictionary(Of String, String)()
		Public EndTag As Boolean = False

		''' <summary>
		''' Parsing starts at 1 to skip "&lt;". Quoted values keep their quotes: src="a.png" is
		''' stored as the seven characters "a.png" including both quotes. Write relies on this and
		''' adds no quotes of its own.
		''' </summary>
		Public Sub New(html As String)
			Dim index As Integer = 0
			Dim lastIndex As Integer = 1
			Dim lastKey As String = Nothing
			Dim lastValue As String = Nothing
			Dim stage As ReadStage = ReadStage.TAG_NAME

			For index = 1 To html.Length - 1

				If Char.IsWhiteSpace(html(index)) AndAlso stage = ReadStage.TAG_NAME Then
					Name = Trim(html.Substring(lastIndex, index - lastIndex))
					stage = ReadStage.NONE
				ElseIf html(index) = "'" AndAlso stage = ReadStage.SINGLE_QUOTE_PROPERTY_VALUE Then
					lastValue = Trim(html.Substring(lastIndex, index - lastIndex + 1))
					stage = ReadStage.NONE
				ElseIf html(index) = """" AndAlso stage = ReadStage.QUOTE_PROPERTY_VALUE Then
					lastValue = Trim(html.Substring(lastIndex, index - lastIndex + 1))
					stage = ReadStage.NONE
				ElseIf Char.IsWhiteSpace(html(index)) AndAlso stage = ReadStage.PLAIN_PROPERTY_VALUE Then
					lastValue = Trim(html.Substring(lastIndex, index - lastIndex))
					stage = ReadStage.NONE
				ElseIf html(index) = "=" AndAlso stage = ReadStage.PROPERTY_NAME Then
					lastKey = Trim(html.Substring(lastIndex, index - lastIndex))
					stage = ReadStage.PLAIN_PROPERTY_VALUE
					lastIndex = index + 1
				ElseIf stage = ReadStage.PLAIN_PROPERTY_VALUE AndAlso html(index) = "'" Then
					stage = ReadStage.SINGLE_QUOTE_PROPERTY_VALUE
				ElseIf stage = ReadStage.PLAIN_PROPERTY_VALUE AndAlso html(index) = """" Then
					stage = ReadStage.QUOTE_PROPERTY_VALUE
				ElseIf stage = ReadStage.NONE AndAlso Not Char.IsWhiteSpace(html(index)) Then
					stage = ReadStage.PROPERTY_NAME
					lastIndex = index
				ElseIf html(index) = ">" AndAlso stage = ReadStage.TAG_NAME Then
					Name = Trim(html.Substring(lastIndex, index - lastIndex))
					stage = ReadStage.NONE
				End If

				If Not String.IsNullOrEmpty(lastKey) AndAlso Not String.IsNullOrEmpty(lastValue) Then
					lastKey = Trim(lastKey)
					lastValue = Trim(lastValue)
					' A repeated attribute name makes Add throw out of the constructor.
					Properties.Add(lastKey, lastValue)
					If LCase(lastKey) = "style" AndAlso Trim(lastValue).Length > 0 Then
						Try
							lastValue = lastValue.Replace("&quot;", """")
							' The surrounding quotes are cut off before splitting. style="color:
							' red; font-size: 12px" gives the entries color=red and
							' font-size=12px. An entry that fails to split, or a repeated name,
							' throws and ends the loop. Entries added before it stay.
							Dim styleList As String() = Split(lastValue.Substring(1, lastValue.Length - 2), ";")
							Dim keyValue As String()

							For Each style As String In styleList
								If Trim(style).Length > 0 Then
									keyValue = style.Split(New Char() {":"c}, 2)
									Me.Styles.Add(Trim(keyValue(0)), Trim(keyValue(1)))
								End If
							Next
						Catch ex As Exception
							' Do nothing... just not going to add the style then.
						End Try
					End If

					lastKey = Nothing
					lastValue = Nothing
				End If
			Next

			' Self-closing is detected by "/>" anywhere in the tag text.
			If html.Contains("/>") Then
				EndTag = True
			End If
		End Sub

		'/// <summary>
		'/// Finds the key for the property name from the collection, ignoring case
		'/// </summary>
		'/// <param name="keyName">The name to look for</param>
		'/// <param name="data">The dictionary of values</param>
		'/// <returns>Returns the key into <paramref name="data"/> for the given property name, ignoring case</returns>
		Private Function FindKey(keyName As String, data As Dictionary(Of String, String)) As String
			' A case-insensitive search that returns the key as stored, because the dictionaries
			' themselves compare keys by exact case.
			Dim result As String = Nothing
			Dim resultFound As Boolean = False
			For Each key As String In data.Keys
				If String.Compare(key, keyName, True) = 0 Then
					resultFound = True
					result = key
					Exit For
				End If
			Next

			If Not resultFound Then
				result = Nothing
			End If

			Return result
		End Function
		''' <summary>
		''' Removes a property or style from this tag object
		''' </summary>
		''' <param name="itemName">Name of property to remove</param>
		Public Sub Remove(itemName As String)
			' Removes the name from both attributes and styles.
			Dim result As String
			result = FindKey(itemName, Properties)

			If result IsNot Nothing Then
				Properties.Remove(result)
			End If

			result = FindKey(itemName, Styles)

			If result IsNot Nothing Then
				Styles.Remove(result)
			End If
		End Sub
		''' <summary>
		''' Converts px font sizes into rem
		''' </summary>
		Public Sub FixFontSizes()
			Dim result As String
			Dim value As Double = 0
			Dim index As Integer = -1
			Dim key As String

			key = FindKey("font-size", Properties)

			If key IsNot Nothing Then
				result = Me.Properties(key)
				index = result.IndexOf("px", 0, StringComparison.CurrentCultureIgnoreCase)

				If index > 0 Then
					Dim quote As String = If(result.StartsWith("""") OrElse result.StartsWith("'"), result.Substring(0, 1), "")
					value = CDbl(result.Substring(quote.Length, index - quote.Length))
					result = quote & (value / 16) & "rem" & result.Substring(index + 2)
					Me.Properties(key) = result
				End If
			End If

			key = FindKey("font-size", Styles)

			If key IsNot Nothing Then
				result = Me.Styles(key)
				index = result.IndexOf("px", 0, StringComparison.CurrentCultureIgnoreCase)

				If index > 0 Then
					' For a style, "18px" becomes "1.5rem". Any text after "px" is kept. index > 0
					' requires at least one character before "px".
					value = CDbl(result.Substring(0, index))
					result = (value / 12D) & "rem" & result.Substring(index + 2)
					Me.Styles(key) = result
				End If
			End If
		End Sub
		''' <summary>
		''' Reads a style or property from this tag object
		''' </summary>
		''' <param name="itemName">The style or property name to read</param>
		''' <returns>Value found in this object, nothing if nothing found</returns>
		Public Function ReadStyle(itemName As String) As String
			' Styles are checked second, so a style wins over an attribute with the same name.
			Dim style As String = Nothing
			Dim key As String = Nothing

			key = FindKey(itemName, Properties)

			If key IsNot Nothing Then
				style = Properties(key)
			End If

			key = FindKey(itemName, Styles)

			If key IsNot Nothing Then
				style = Styles(key)
			End If

			Return style
		End Function
		''' <summary>
		''' Sets an attribute in this tag object
		''' </summary>
		''' <param name="itemName">The attribute name to set</param>
		''' <param name="value">The attribute value</param>
		Public Sub SetAttribute(itemName As String, ByRef value As String)
			Dim key As String = Nothing

			key = FindKey(itemName, Properties)

			If key IsNot Nothing Then
				Properties(key) = value
			Else
				Properties.Add(itemName, value)
			End If
		End Sub
		''' <summary>
		''' Sets a style in this tag object
		''' </summary>
		''' <param name="itemName">The style name to set</param>
		''' <param name="value">The style value</param>
		Public Sub SetStyle(itemName As String, value As String)
			Dim key As String = Nothing

			key = FindKey(itemName, Styles)

			If key IsNot Nothing Then
				Styles(key) = value
			Else
				Styles.Add(itemName, value)
			End If
		End Sub
		''' <summary>
		''' Writes this object out as html
		''' </summary>
		''' <param name="builder">The string builder to write to</param>
		Public Sub Write(builder As StringBuilder)
			' Styles are emitted in single quotes where the style attribute stood, or after all
			' attributes if the tag had none.
			Dim styleIn As Boolean = False

			builder.Append("<" & Me.Name)

			For Each key As String In Properties.Keys
				If LCase(key) = "style" Then
					builder.Append(" style='")
					For Each keyStyle As String In Me.Styles.Keys
						builder.Append(keyStyle & ": " & Me.Styles(keyStyle) & ";")
					Next
					builder.Append("'")
					styleIn = True
				Else
					builder.Append(" " & key & "=" & Properties(key))
				End If
			Next
			If Not styleIn And Styles.Count > 0 Then
				builder.Append(" style='")
				For Each key As String In Me.Styles.Keys
					builder.Append(key & ": " & Me.Styles(key) & ";")
				Next
				builder.Append("'")
				styleIn = True
			End If

			If Me.EndTag Then
				builder.Append(" />")
			Else
				builder.Append(">")
			End If
		End Sub

		''' <summary>
		''' Leaves the object unusable; it is not IDisposable.
		''' </summary>
		Public Sub Dispose()
			Name = Nothing
			Properties.Clear()
			Styles.Clear()
			Properties = Nothing
			Styles = Nothing
		End Sub

	End Class

	' This routine will convert the output from TinyMCE to HTML that can be
	' displayed on the web via the cloud server.
	Public Function HtmlCleanUp(incoming As String, workingPath As String, convertToRem As Boolean,
								insertImages As Boolean) As String
		' In situations with heavy use of the editor, we can end up with
		' many megabytes of cleaned up HTML. 1 Mega means a lot of heap resizing
		' when we use the StringBuilder (since it is dynamically resized by
		' doubling the size when needed). Adding an image, particularly, will 
		' result in a larger than 2 megabyte cleaned output.

		Const initialBuilderSize As Integer = 1024 * 1024 * 2


		' Static: one builder is shared by every call and reset at its start, so calls must not
		' overlap. Clearing Length keeps the 2 MB capacity.
		Static builder As New StringBuilder(initialBuilderSize)
		Dim index As Integer = -1
		Dim start As Integer = 0
		Dim check As Boolean = False
		Dim tag As TagObject = Nothing

		Dim retVal As String

		builder.Length = 0

		index = incoming.IndexOf("<", start, StringComparison.CurrentCultureIgnoreCase)

		Do While index >= 0
			builder.Append(incoming.Substring(start, index - start))
			' If no ">" follows, IndexOf gives -1, start becomes 0 and the Substring below throws.
			start = incoming.IndexOf(">", index, StringComparison.CurrentCultureIgnoreCase) + 1

			tag = New TagObject(incoming.Substring(index, start - index))

			' Each name is removed from attributes and styles alike, so "display" and "position"
			' styles are dropped.
			tag.Remove("_mce_src")
			tag.Remove("_mce_style")
			tag.Remove("display")
			tag.Remove("position")
			If convertToRem Then
				tag.FixFontSizes()
			End If

			If LCase(tag.Name) = "img" Then

				Dim fileName As String = Trim(tag.ReadStyle("src"))

				tag.SetStyle("vertical-align", "middle")
				If Not String.IsNullOrEmpty(fileName) Then
					' The stored src still carries its quotes; the first character is taken as the
					' quote to strip.
					Dim quote As String = fileName.Substring(0, 1)
					Dim quoteIndex As String = fileName.IndexOf(quote, 1, StringComparison.CurrentCultureIgnoreCase)
					fileName = fileName.Substring(1, quoteIndex - 1)
					' workingPath must end with a directory separator, since it is joined to the
					' name by plain concatenation. Names that resolve outside it, such as
					' "..\x.png", are left as they are.
					If IsWithinWorkingPath(workingPath, fileName) AndAlso File.Exists(workingPath + fileName) Then
						If insertImages Then
							Dim picture As Image
							Dim width As String = Nothing
							Dim height As String = Nothing

							' The stated size is read before removal. max-width 100% and height
							' Auto then let the image scale with its container.
							width = tag.ReadStyle("width")
							tag.Remove("width")
							height = tag.ReadStyle("height")
							tag.Remove("height")
							tag.SetStyle("max-width", "100%")
							tag.SetStyle("height", "Auto")

							If fileName.EndsWith(".svg", StringComparison.CurrentCultureIgnoreCase) Then
								' SVG files are embedded as they are, with no size check or
								' resize.
								fileName = """data:image/svg+xml;base64," & Convert.ToBase64String(File.ReadAllBytes(workingPath + fileName)) & """"
								tag.SetAttribute("src", fileName)

							Else
								Dim fileStream As New FileStream(workingPath + fileName, FileMode.Open)
								picture = Nothing
								Try

									' The stream stays open while the Image is in use, since GDI+ may
									' read from it for the image's lifetime.
									picture = Image.FromStream(fileStream, False, False)

									width = GetNumericValue(width)
									height = GetNumericValue(height)

									' Set the width
									If String.IsNullOrEmpty(width) Then
										' Width empty, set it to the actual width of the image
										If String.IsNullOrEmpty(height) Then
											width = picture.Width
										ElseIf height.EndsWith("%") Then
											' Width comes from the container
											tag.SetStyle("height", height)
											width = picture.Width
										Else
											' Scales the image based off the height
											width = picture.Width * (CDbl(height) / picture.Height)
										End If
									ElseIf width.EndsWith("%") Then
										' Width comes from the container
										tag.SetStyle("width", width)
										width = picture.Width
									End If

									' Set the height
									If String.IsNullOrEmpty(height) Then
										' Height is empty, base the empty size off the width
										height = picture.Height * (CDbl(width) / picture.Width)
									ElseIf height.EndsWith("%") Then
										' Height comes from the container
										tag.SetStyle("height", height)
										height = picture.Height
									End If

									' The limit is on pixel area: 1600x1200 (1,920,000) passes, while
									' 2000x1250 (2,500,000) does not.
									If CDbl(width) * CDbl(height) < 2500000 Then
										' I'm too impatient to fix TinyMCE from providing really big width/height properties
										' so I am just resizing to ensure the bitmap gets into the base64 string, technically
										' makes the string smaller in memory and actual size.
										picture = ResizeImage(picture, CInt(width), CInt(height))
										Dim memoryStream As New MemoryStream
										' A case-sensitive match: ".JPG" or ".jpeg" files are
										' re-encoded as PNG.
										If fileName.EndsWith(".jpg") Then
											picture.Save(memoryStream, Imaging.ImageFormat.Jpeg)
											memoryStream.Flush()
											' GetBuffer returns the whole underlying buffer, which may
											' be longer than the data, so Length bounds the encoded
											' bytes.
											fileName = """data:image/jpg;base64," & Convert.ToBase64String(memoryStream.GetBuffer(), 0, CInt(memoryStream.Length)) & """"
										Else
											picture.Save(memoryStream, Imaging.ImageFormat.Png)
											memoryStream.Flush()
											fileName = """data:image/png;base64," & Convert.ToBase64String(memoryStream.GetBuffer(), 0, CInt(memoryStream.Length)) & """"
										End If
										memoryStream.Close()
										memoryStream.Dispose()
										tag.SetAttribute("src", fileName)
									Else
										fileName = """errorimage.png"""
										tag.SetAttribute("src", fileName)
										' The exception is deferred until the whole document is built,
										' so the caller still gets the cleaned HTML.
										check = True
									End If
								Finally
									If picture IsNot Nothing Then
										picture.Dispose()
									End If
									fileStream.Dispose()
								End Try
							End If
						Else
							' Without embedding, src becomes an absolute file URI.
							Dim fileUri As New Uri(workingPath + fileName)
							fileName = """" & fileUri.AbsoluteUri & """"
							tag.SetAttribute("src", fileName)

						End If
					End If
				End If
			End If

			tag.Write(builder)

			tag.Dispose()

			index = incoming.IndexOf("<", start, StringComparison.CurrentCultureIgnoreCase)
		Loop

		' Appends any text after the last tag.
		builder.Append(incoming.Substring(start))

		If check Then
			Throw New ImageTooLargeException(builder.ToString())
		End If

		retVal = builder.ToString()

		Return retVal
	End Function

	Private Function IsWithinWorkingPath(workingPath As String, fileName As String) As Boolean
		Try
			' Appending "a" and taking the directory yields the working folder itself when
			' workingPath ends with a separator.
			Dim baseFolder As String = Path.GetDirectoryName(Path.GetFullPath(workingPath + "a"))
			Dim fullPath As String = Path.GetFullPath(workingPath + fileName)
			If Not baseFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
				baseFolder &= Path.DirectorySeparatorChar
			End If
			Return fullPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase)
		Catch ex As Exception
			' Any path that cannot be resolved counts as outside.
			Return False
		End Try
	End Function

	Private Function GetNumericValue(value As String) As String
		If Not String.IsNullOrEmpty(value) Then
			' "300px" gives "300", "50%" gives "50%", "12.5px" gives "12". Text with no digits
			' gives "", which callers treat as missing.
			Dim numberMatch As Match = Regex.Match(value, "\d+%*")
			Return numberMatch.Value
		Else
			Return value
		End If
	End Function
End Module

''' <summary>
''' Carries the cleaned HTML, so callers can still use the output when an image was too large.
''' </summary>
Public Class ImageTooLargeException
	Inherits Exception

	Public Sub New(html As String)

		MyBase.New("One or more images could not be opened by DraleZa do to it's potential size.")
		_html = html

	End Sub

	Private _html As String = ""
	Public ReadOnly Property HTML As String
		Get
			Return _html
		End Get
	End Property

End Class
