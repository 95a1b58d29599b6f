' Models a hot spot question, where participants answer by picking a point on an image, along with
' the rectangles that define its scored regions. HotSpotQuestion owns a list of HotSpotGroup
' areas, and each group holds HotSpotRectangle shapes. InternalScore tests a response's point
' against the groups in list order and records the matching group on the response; GetResults
' later uses that group to bucket and count answers. The question, its groups and their rectangles
' are written and read as nested XML, and each Load moves the shared reader past its own element
' so the caller can carry on. The image is stored as a JPEG under a HotSpotImages folder of the
' session's working directory, and one shared cache holds the last image that any instance loaded
' or saved.
Imports System.Text
Imports System.Xml
Imports System.IO
Imports System.Drawing

''' <summary>
''' A named region of the image, made of one or more shapes, that scores as Correct or Incorrect, or
''' with an explicit point Value that overrides the question's default scoring in MaxPoints.
''' </summary>
Public Class HotSpotGroup
    Public Name As String = Nothing
    Public ValueType As TTValueType = TTValueType.Correct
    Public Value As Double? = Nothing
    Private _shapes As New List(Of HotSpotShape)
    ''' <summary>
    ''' A fresh GUID for every instance, including each one created while loading, so it identifies
    ''' the group only within the current in-memory session. GetResults uses it as the result key.
    ''' </summary>
    Friend identifier As String = System.Guid.NewGuid.ToString

    ''' <summary>
    ''' Falls back to the localized Correct text only when ValueType is Correct; any other value
    ''' type shows the localized Incorrect text.
    ''' </summary>
    Public ReadOnly Property Label As String
        Get
            If String.IsNullOrEmpty(Me.Name) Then
                If Me.ValueType = TTValueType.Correct Then
                    Return My.Resources.Localization.Correct
                Else
                    Return My.Resources.Localization.Incorrect
                End If
            Else
                Return Me.Name
            End If
        End Get
    End Property

    Public ReadOnly Property Shapes As List(Of HotSpotShape)
        Get
            Return _shapes
        End Get
    End Property

    ''' <summary>
    ''' The point is inside the group if any one shape contains it. The search stops at the first
    ''' hit, and a group with no shapes contains nothing.
    ''' </summary>
    Public Function ContainsPoint(point As PointF) As Boolean
        Dim bIn As Boolean = False
        For Each shape As HotSpotShape In Me.Shapes
            If shape.ContainsPoint(point) Then
                bIn = True
                Exit For
            End If
        Next
        Return bIn
    End Function

    ''' <summary>
    ''' Expects the reader to be positioned on the group start element. It leaves the reader just
    ''' past the matching end element, so the parent loop in HotSpotQuestion.Load can continue.
    ''' </summary>
    Public Sub Load(ByVal srData As XmlReader)
        Try
            ' A self-closing group has no children, so the reader only steps past it and the group
            ' keeps its defaults.
            If srData.IsEmptyElement Then
                srData.Read()
                Return
            End If

            srData.Read()

            _shapes.Clear()
            ' Reads the child elements until the closing group tag. Unknown elements are discarded
            ' through DestroyUnknownNode so that newer files can still be read.
            Do While srData.NodeType <> XmlNodeType.EndElement OrElse Not srData.Name = "group"
                Select Case srData.Name
                    Case "shapes"
                        srData.Read()
                        ' Only rectangle is a known shape. Each HotSpotRectangle.Load consumes its
                        ' own element, so after it the reader sits on the next sibling.
                        Do While srData.NodeType <> XmlNodeType.EndElement OrElse Not srData.Name = "shapes"
                            Select Case srData.Name
                                Case "rectangle"
                                    Dim tRectangle As New HotSpotRectangle
                                    tRectangle.Load(srData)
                                    _shapes.Add(tRectangle)
                                Case Else
                                    XMLMethods.DestroyUnknownNode(srData)
                            End Select
                            XMLMethods.EatWhiteSpace(srData)
                        Loop
                        ' Steps past the closing shapes tag before the outer loop resumes.
                        srData.Read()
                    Case "name"
                        Me.Name = XMLMethods.ReadXMLString(srData)
                    Case "value"
                        Me.Value = XMLMethods.ReadXMLDouble(srData)
                    Case "valuetype"
                        ' The stored integer is converted implicitly to TTValueType, which matches
                        ' how Save writes the enum as a number.
                        Me.ValueType = XMLMethods.ReadXMLInteger(srData)
                    Case Else
                        XMLMethods.DestroyUnknownNode(srData)
                End Select

                XMLMethods.EatWhiteSpace(srData)
            Loop

            ' Consumes the closing group tag. Any exception above is caught and discarded, leaving
            ' whatever fields had been read by that point.
            srData.Read()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' A group with no shapes is not written at all, so it disappears after a save and reload.
    ''' Value is written only when it is set, which keeps a missing value as Nothing on load.
    ''' </summary>
    Public Sub Save(ByRef xWriter As XmlWriter)
        If _shapes.Count > 0 Then
            xWriter.WriteStartElement("group")
            XMLMethods.SimpleNode(xWriter, "name", Me.Name)
            XMLMethods.SimpleNode(xWriter, "valuetype", Me.ValueType)
            If Me.Value.HasValue Then
                XMLMethods.SimpleNode(xWriter, "value", Me.Value.Value)
            End If
            xWriter.WriteStartElement("shapes")
            For Each shape As HotSpotShape In _shapes
                shape.Save(xWriter)
            Next
            xWriter.WriteEndElement()

            xWriter.WriteEndElement()
        End If
    End Sub
End Class

''' <summary>
''' An axis-aligned rectangle shape. It is stored as a RectangleF but serialized as left, top, right
''' and bottom edges.
''' </summary>
Public Class HotSpotRectangle
    Implements HotSpotShape
    Public rectangle As RectangleF

    Public Sub New()
        rectangle = New RectangleF
    End Sub

    Public Sub New(source As RectangleF)
        rectangle = source
    End Sub

    ''' <summary>
    ''' Converts edge coordinates to location and size. For example, left 10, top 20, right 50,
    ''' bottom 80 gives a rectangle at (10,20) with width 40 and height 60.
    ''' </summary>
    Public Sub New(left As Single, top As Single, right As Single, bottom As Single)
        rectangle = New RectangleF(left, top, right - left, bottom - top)
    End Sub
    Function ContainsPoint(point As PointF) As Boolean Implements HotSpotShape.ContainsPoint
        Return rectangle.Contains(point)
    End Function
    Public Sub Load(ByVal srData As XmlReader) Implements HotSpotShape.Load
        Try

            ' The attribute strings are converted to Single implicitly. A missing or non-numeric
            ' attribute throws, and the handler below still advances the reader.
            rectangle.Location = New PointF(srData.GetAttribute("left"), srData.GetAttribute("top"))
            ' The width is derived from the right edge minus the left edge just set, which inverts
            ' what Save writes.
            rectangle.Width = srData.GetAttribute("right") - rectangle.Left
            rectangle.Height = srData.GetAttribute("bottom") - rectangle.Top

            ' Rectangles are written as empty elements with attributes only, so one Read moves
            ' past the whole element.
            srData.Read()
        Catch ex As Exception
            ' Even on failure the reader is moved forward, so the shape loop in HotSpotGroup.Load
            ' does not stall on the same node. The rectangle may stay partly set.
            srData.Read()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the Right and Bottom edges rather than width and height, in the same form that Load
    ''' expects.
    ''' </summary>
    Public Sub Save(ByRef xWriter As XmlWriter) Implements HotSpotShape.Save
        xWriter.WriteStartElement("rectangle")
        xWriter.WriteAttributeString("left", rectangle.Left)
        xWriter.WriteAttributeString("top", rectangle.Top)
        xWriter.WriteAttributeString("right", rectangle.Right)
        xWriter.WriteAttributeString("bottom", rectangle.Bottom)
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Two rectangles compare equal when their RectangleF values match exactly. Any other object
    ''' falls back to reference equality.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is HotSpotRectangle Then
            Return rectangle.Equals(DirectCast(obj, HotSpotRectangle).rectangle)
        End If
        Return MyBase.Equals(obj)
    End Function
End Class

''' <summary>
''' A question answered by a point on an image. The point is scored by which area contains it, and
''' the image file is kept in the session's working directory.
''' </summary>
Public Class HotSpotQuestion
    Inherits TTQuestion

    Private _areas As New List(Of HotSpotGroup)
    ''' <summary>
    ''' A path relative to Parent.WorkingDirectory, such as HotSpotImages\&lt;guid&gt;.jpg, as set
    ''' by SaveHotSpotImage.
    ''' </summary>
    Private _image As String 'filename


    ''' <summary>
    ''' The pixel size of the stored image. It is persisted as attributes of the image element and
    ''' used to build a blank bitmap when the file is missing.
    ''' </summary>
    Private imageHeight As Integer
    Private imageWidth As Integer

    Public Shared MAX_HOTSPOT_IMAGE_SIZE As Integer = 1048576
    Public Shared MAX_HOTSPOT_WIDTH As Integer = 1280
    Public Shared MAX_HOTSPOT_HEIGHT As Integer = 720
    ''' <summary>
    ''' A file dialog filter of the form label|patterns, listing the image extensions offered for
    ''' selection.
    ''' </summary>
    Public Shared IMAGE_FILTER As String = My.Resources.Localization.ImageFiles & " (*.bmp;*.jpg;*.gif;*.png;*.jpeg)|*.bmp;*.jpg;*.gif;*.png;*.jpeg" ' Make it easy to know what file types are currently supported

    ''' <summary>
    ''' A one-entry image cache shared by all instances: the question whose image is currently held,
    ''' and that image.
    ''' </summary>
    Private Shared lastImageQuestion As HotSpotQuestion = Nothing
    Private Shared lastImage As Drawing.Image = Nothing

    Public Sub New(parent As TTSession)
        MyBase.New(parent)
    End Sub
    ''' <summary>
    ''' The largest value any area can award, starting from 0, so the result is never negative and
    ''' is 0 when there are no areas. An area with an explicit Value counts that value. A Correct
    ''' area without one counts both scoring defaults. Example: areas with Value 3 and Correct (no
    ''' value), where Correct is 5 and Incorrect is -1, give 5.
    ''' </summary>
    Public Overrides ReadOnly Property MaxPoints As Double
        Get
            Dim points As Double = 0
            If _areas.Count > 0 Then
                For Each aGroup As HotSpotGroup In _areas
                    If aGroup.Value.HasValue Then
                        ' IIf evaluates both branches and returns Object, which is then converted
                        ' back to Double.
                        points = IIf(aGroup.Value.GetValueOrDefault > points, aGroup.Value.GetValueOrDefault, points)
                    ElseIf aGroup.ValueType = TTValueType.Correct Then
                        ' Incorrect areas without an explicit value add nothing here. Only Correct
                        ' areas bring in the scoring defaults.
                        points = IIf(ScoringInfo.Correct > points, ScoringInfo.Correct, points)
                        points = IIf(ScoringInfo.Incorrect > points, ScoringInfo.Incorrect, points)
                    End If
                Next
            End If
            Return points
        End Get
    End Property
    ''' <summary>
    ''' Records a clicked point as the text "x|y" and keeps the numeric coordinates on a
    ''' HotSpotResponse. The bookkeeping is the same as in AddResponse.
    ''' </summary>
    Public Function AddPointResponse(deviceId As String, x As Single, y As Single, timeStamp As DateTime) As TTResponse
        Asked = True
        ' The device ID is normalized before any lookup, so the response and responder
        ' dictionaries are keyed consistently.
        deviceId = PublicMethods.LTrimZeros(deviceId)
        Dim response As String = x & "|" & y
        ' A device that has already answered gets its existing response updated in place, and the
        ' change is added to the response history through AddResponseEntry.
        If _responses.ContainsKey(deviceId) Then
            AddResponseEntry(deviceId, response, timeStamp)
            If response <> String.Empty Then
                Dim aResponse As HotSpotResponse = _responses(deviceId)
                aResponse.X = x
                aResponse.Y = y
                aResponse.Time = timeStamp
                Return aResponse
            Else
                Return _responses(deviceId)
            End If
        ElseIf Not String.IsNullOrEmpty(response) Then
            AddResponseEntry(deviceId, response, timeStamp)
            ' The first AddResponder call makes sure the responder exists. The second one supplies
            ' the responder object for the new response.
            If Not Parent._responders.ContainsKey(deviceId) Then
                AddResponder(deviceId)
            End If
            Dim aResponse As HotSpotResponse = GetNewResponseObject()
            aResponse.Responder = AddResponder(deviceId)
            aResponse.Question = Me
            aResponse.X = x
            aResponse.Y = y
            ' The responder's own response map is keyed by this question's Key. It is replaced or
            ' added so that it stays in step with _responses.
            If aResponse.Responder._responses.ContainsKey(Key) Then
                aResponse.Responder._responses(Key) = aResponse
            Else
                aResponse.Responder._responses.Add(Key, aResponse)
            End If
            aResponse.Time = timeStamp
            _responses.Add(deviceId, aResponse)
            Return aResponse
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The text form of response recording. A repeat answer overwrites Response as given, while a
    ''' first answer is stored trimmed. An empty first answer creates nothing and returns Nothing.
    ''' </summary>
    Public Overrides Function AddResponse(ByVal deviceID As String, ByVal response As String, ByVal timeStamp As Date) As TTResponse
        Asked = True
        deviceID = PublicMethods.LTrimZeros(deviceID)
        Dim aResponse As TTResponse
        If _responses.ContainsKey(deviceID) Then
            AddResponseEntry(deviceID, response, timeStamp)
            If response <> String.Empty Then
                aResponse = _responses(deviceID)
                aResponse.Response = response
                aResponse.Time = timeStamp
                Return aResponse
            Else
                Return _responses(deviceID)
            End If
        ElseIf Not String.IsNullOrEmpty(response) Then
            AddResponseEntry(deviceID, response, timeStamp)
            If Not Parent._responders.ContainsKey(deviceID) Then
                AddResponder(deviceID)
            End If
            aResponse = GetNewResponseObject()
            aResponse.Responder = AddResponder(deviceID)
            aResponse.Question = Me
            ' Response is set here, not X and Y, so the HotSpotResponse itself decides how the
            ' text maps to a point.
            aResponse.Response = Trim(response)
            If aResponse.Responder._responses.ContainsKey(Key) Then
                aResponse.Responder._responses(Key) = aResponse
            Else
                aResponse.Responder._responses.Add(Key, aResponse)
            End If
            aResponse.Time = timeStamp
            _responses.Add(deviceID, aResponse)
            Return aResponse
        Else
            Return Nothing
        End If
    End Function

    Protected Overrides Function GetNewResponseObject() As TTResponse
        Return New HotSpotResponse
    End Function
    ''' <summary>
    ''' Anonymous questions are never graded. Otherwise the question is graded as soon as one area
    ''' is marked Correct.
    ''' </summary>
    Public Overrides ReadOnly Property IsGraded As Boolean
        Get
            Dim bGraded As Boolean = False
            If Not Anonymous Then
                For Each area In _areas
                    If area.ValueType = TTValueType.Correct Then
                        bGraded = True
                        Exit For
                    End If
                Next
            End If
            Return bGraded
        End Get
    End Property

    Public Property Image As String
        Get
            Return _image
        End Get
        Friend Set(ByVal value As String)
            _image = value
        End Set
    End Property

    ''' <summary>
    ''' True when the shared cache already holds this question's image, or when an image path is set
    ''' and resolves through GetImageFullPath to an existing file.
    ''' </summary>
    Public ReadOnly Property CanLoadHotSpotImage As Boolean
        Get
            Dim canLoad As Boolean = False
            If lastImageQuestion Is Me AndAlso lastImage IsNot Nothing Then
                canLoad = True
            Else
                If Not String.IsNullOrEmpty(_image) Then
                    If File.Exists(GetImageFullPath()) Then
                        canLoad = True
                    End If
                End If
            End If
            Return canLoad
        End Get
    End Property

    ''' <summary>
    ''' Loads the hot spot image from disk, adding caching support to prevent additional disk reads/GDI+ operations
    ''' </summary>
    ''' <returns>The loaded image or nothing if the file does not exist</returns>
    ''' <remarks></remarks>
    Public Function LoadHotSpotImage() As Drawing.Image
        ' The disk is read only when the cache belongs to another question. Otherwise the cached
        ' bitmap is reused.
        If lastImageQuestion IsNot Me Then
            If Not String.IsNullOrEmpty(_image) Then
                Dim imagePath As String = GetImageFullPath()
                If File.Exists(imagePath) Then
                    ' must dispose of the image before attempting to delete it
                    Using tImage As Drawing.Image = New Bitmap(imagePath)
                        ' The image is copied into a new Bitmap and the file-backed one is
                        ' disposed, so the file is not held open and SaveHotSpotImage or Remove
                        ' can delete it later.
                        lastImage = New Bitmap(tImage)
                    End Using
                Else
                    ' If the file is missing, a blank bitmap of the recorded size stands in, so
                    ' callers still get an image of the right dimensions.
                    lastImage = New Bitmap(imageWidth, imageHeight)
                End If
                lastImageQuestion = Me
            Else
                ' With no image path, the cached image is cleared, but lastImageQuestion is left
                ' as it was.
                lastImage = Nothing
            End If
        End If
        If lastImage Is Nothing Then
            Return Nothing
        End If
        ' Every returned image passes through CompressImage, including cached ones.
        Return CompressImage(lastImage)
    End Function

    ''' <summary>
    ''' Rotates, resizes and changes the DPI of an image to fit within our requirements
    ''' </summary>
    ''' <param name="image"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CompressImage(image As Drawing.Image) As Drawing.Image
        ' Property 274 is the EXIF orientation tag, which the code reads as a single value from 1
        ' to 8. The pixels are rotated or flipped in place to match it, and the tag is then
        ' removed so a later call does not rotate again.
        If Array.IndexOf(image.PropertyIdList, 274) > -1 Then
            Dim orientation As Integer = CInt(image.GetPropertyItem(274).Value(0))
            Select Case orientation
                Case 1
                    ' No rotation required.
                Case 2
                    image.RotateFlip(RotateFlipType.RotateNoneFlipX)
                Case 3
                    image.RotateFlip(RotateFlipType.Rotate180FlipNone)
                Case 4
                    image.RotateFlip(RotateFlipType.Rotate180FlipX)
                Case 5
                    image.RotateFlip(RotateFlipType.Rotate90FlipX)
                Case 6
                    image.RotateFlip(RotateFlipType.Rotate90FlipNone)
                Case 7
                    image.RotateFlip(RotateFlipType.Rotate270FlipX)
                Case 8
                    image.RotateFlip(RotateFlipType.Rotate270FlipNone)
            End Select
            ' This EXIF data is now invalid and should be removed.
            image.RemovePropertyItem(274)
        End If

        ' Images larger than 1280×720 on either side are scaled uniformly by the smaller of the
        ' two ratios, so both sides fit while the aspect ratio is kept.
        If image.Size.Width > MAX_HOTSPOT_WIDTH OrElse image.Size.Height > MAX_HOTSPOT_HEIGHT Then
            ' For example, 1920×1440 gives magW 0.667 and magH 0.5. The factor 0.5 is used, which
            ' produces 960×720. A 2560×1440 image gives 0.5 for both ratios and becomes 1280×720.
            Dim magW As Double = CDbl(MAX_HOTSPOT_WIDTH) / CDbl(image.Size.Width)
            Dim magH As Double = CDbl(MAX_HOTSPOT_HEIGHT) / CDbl(image.Size.Height)
            Dim mag As Double = Math.Min(magW, magH)
            image = RenriBex.DrawingCommon.ScaleImageAndDPI(image, New SizeF(mag, mag))
        End If
        Return image
    End Function

    ''' <summary>
    ''' Saves the hot spot image to disk, modifying the file name and caching the file image
    ''' when possible
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveHotSpotImage(image As Drawing.Image)
        ' The HotSpotImages folder is created even when image is Nothing, and in that case nothing
        ' else happens.
        If Not Directory.Exists(IO.Path.Combine(Parent.WorkingDirectory, "HotSpotImages")) Then
            Directory.CreateDirectory(IO.Path.Combine(Parent.WorkingDirectory, "HotSpotImages"))
        End If
        If image IsNot Nothing Then
            Try
                'Since I ended up using a different name for the file I need to delete the old file somewhat different
                Dim oldImagePath As String = GetImageFullPath()
                If File.Exists(oldImagePath) Then
                    File.Delete(oldImagePath)
                End If
            Catch ex As Exception
            End Try

            Dim fMemStream As New MemoryStream
            ' The image is compressed before encoding, so the stored file and the recorded width
            ' and height reflect the rotated and resized image.
            image = CompressImage(image)
            Dim jpegEncoder As Imaging.ImageCodecInfo = Imaging.ImageCodecInfo.GetImageEncoders.FirstOrDefault(Function(x) x.FormatID = Imaging.ImageFormat.Jpeg.Guid)
            Dim myEncoderParameters As New Imaging.EncoderParameters(1)
            ' Encodes as JPEG at quality 80, using the first installed encoder whose format
            ' matches JPEG.
            myEncoderParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, 80L)

            image.Save(fMemStream, jpegEncoder, myEncoderParameters)
            ' Each save gets a new GUID file name instead of reusing the old name.
            _image = IO.Path.Combine("HotSpotImages", System.Guid.NewGuid.ToString & ".jpg")
            Dim fOutput As FileStream = File.Create(IO.Path.Combine(Parent.WorkingDirectory, _image))
            Try
                fMemStream.WriteTo(fOutput)
                ' The dimensions and the cache are updated only after the bytes are written to the
                ' file, so a failed write leaves the previous cache in place.
                imageHeight = image.Height
                imageWidth = image.Width
                lastImageQuestion = Me
                lastImage = image
                fMemStream.Flush()
                fMemStream.Close()
                fOutput.Flush()
            Finally
                fOutput.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs the base removal first, then deletes the image file. File errors are ignored, so
    ''' removal always completes.
    ''' </summary>
    Public Overrides Sub Remove()
        MyBase.Remove()
        Try
            Dim imagePath As String = GetImageFullPath()
            If System.IO.File.Exists(imagePath) Then
                System.IO.File.Delete(imagePath)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The element order here matches what Load and LoadChild read. When bQuestionList is True,
    ''' responses, history and wager are left out, so only the question definition is written.
    ''' </summary>
    Public Overrides Sub Save(ByRef xWriter As XmlWriter, Optional bQuestionList As Boolean = False)
        xWriter.WriteStartElement("hotspot")
        SaveChildren(xWriter, bQuestionList)
        If _files.Count > 0 Then
            SaveFiles(xWriter, _files)
        End If
        If Standards.Count > 0 Then
            SaveStandards(xWriter)
        End If
        ' The default scores for Correct and Incorrect areas. InternalScore and MaxPoints use them
        ' whenever an area has no explicit Value.
        XMLMethods.SimpleNode(xWriter, "correctvalue", _scoringInfo.Correct)
        XMLMethods.SimpleNode(xWriter, "incorrectvalue", _scoringInfo.Incorrect)
        XMLMethods.ConditionalNode(xWriter, "correctanswerindicator", Me.UseCorrectAnswerIndicator)
        XMLMethods.ConditionalNode(xWriter, "speedscoring", _scoringInfo.SpeedScoring)
        ' The image element carries the pixel size as attributes and the relative file path as
        ' text.
        xWriter.WriteStartElement("image")
        xWriter.WriteAttributeString("width", imageWidth)
        xWriter.WriteAttributeString("height", imageHeight)
        xWriter.WriteString(_image)
        xWriter.WriteEndElement()
        ' The areas element is written only when at least one area exists, and each group skips
        ' itself if it has no shapes.
        If _areas.Count > 0 Then
            xWriter.WriteStartElement("areas")
            For Each aGroup As HotSpotGroup In _areas
                aGroup.Save(xWriter)
            Next
            xWriter.WriteEndElement()
        End If
        ' Saving the response data is what lets GetResults be rebuilt after a reload.
        If Not bQuestionList Then
            SaveResponses(xWriter)
            SaveResponseHistory(xWriter)
            SaveWager(xWriter)
        End If
        SaveMetadata(xWriter)
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Reads the question's children starting from the hotspot start element. Anything that is not
    ''' image or areas goes to the base class's LoadChild.
    ''' </summary>
    Public Overrides Sub Load(ByVal srData As XmlReader)
        srData.Read()
        ' The loop stops as soon as the reader reaches an end element or a node named hotspot. The
        ' final Read steps past that node.
        While srData.NodeType <> XmlNodeType.EndElement AndAlso Not srData.Name = "hotspot"
            Select Case srData.Name
                Case "image"
                    ' The width and height attribute strings are converted to Integer implicitly.
                    ' ReadElementContentAsString then reads the path and moves past the element.
                    imageWidth = srData.GetAttribute("width")
                    imageHeight = srData.GetAttribute("height")
                    _image = srData.ReadElementContentAsString
                Case "areas"
                    srData.Read()
                    ' Each group's Load consumes its own element. After the loop, the extra Read
                    ' steps past the closing areas tag.
                    Do While srData.NodeType <> XmlNodeType.EndElement OrElse Not srData.Name = "areas"
                        Select Case srData.Name
                            Case "group"
                                Dim aGroup As New HotSpotGroup
                                aGroup.Load(srData)
                                _areas.Add(aGroup)
                            Case Else
                                XMLMethods.DestroyUnknownNode(srData)
                        End Select
                        XMLMethods.EatWhiteSpace(srData)
                    Loop
                    srData.Read()
                Case Else
                    MyBase.LoadChild(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub
    Public Overrides ReadOnly Property TPQuestionType As TTQuestionType
        Get
            Return TTQuestionType.HotSpot
        End Get
    End Property
    Public Overrides ReadOnly Property BaseQuestionType As TTQuestionType
        Get
            Return TTQuestionType.HotSpot
        End Get
    End Property

    Public Overrides Function GetResults() As TTResults
        Return GetResults(Nothing)
    End Function
    ''' <summary>
    ''' Buckets responses by the area that InternalScore assigned to each one, with weighted counts.
    ''' Points that hit no area share a single bucket under the empty-string key.
    ''' </summary>
    Public Overrides Function GetResults(oList As ICollection(Of TTParticipant)) As TTResults
        Dim results As New SortedList(Of String, TTResult)
        Dim aResult As TTResult
        Dim respondent As TTResponse
        Dim totalResponses As Double = 0

        Dim aResults As New TTResults
        aResults.Title = Me.Text
        Dim sTitle As String = String.Empty
        ' Only the responses allowed for the given participant list are counted. Passing Nothing
        ' comes from the parameterless overload.
        For Each respondent In GetRestrictedResponseSet(oList)
            Dim point As HotSpotResponse = DirectCast(respondent, HotSpotResponse)
            ' A point outside every area is labeled Incorrect when the question is graded, and
            ' Unknown when it is not.
            If point.Group Is Nothing Then
                If Not results.ContainsKey(String.Empty) Then
                    ' Current results item is the incorrect box, which doesn't exist yet
                    If IsGraded Then
                        aResult = New TTResult(My.Resources.Localization.Incorrect, Nothing, 0)
                        aResult.ValueType = TTValueType.Incorrect
                    Else
                        aResult = New TTResult(My.Resources.Localization.Unknown, Nothing, 0)
                        aResult.ValueType = TTValueType.NoValue
                    End If

                    aResult.Key = String.Empty
                    aResult.PointResponses = New List(Of PointResponse)
                    results.Add(String.Empty, aResult)
                Else
                    aResult = results(String.Empty)
                End If
            Else
                ' Results are keyed by the group identifier, not by its label, so two groups with
                ' the same name still get separate buckets.
                If Not results.ContainsKey(point.Group.identifier) Then
                    aResult = New TTResult(point.Group.Label, Nothing, 0)
                    aResult.PointResponses = New List(Of PointResponse)
                    aResult.Key = point.Group.identifier
                    results.Add(aResult.Key, aResult)
                    aResult.ValueType = point.Group.ValueType
                Else
                    aResult = results(point.Group.identifier)
                End If
            End If
            aResult.PointResponses.Add(point.PointResponse)
            ' Counts are weighted by VotingWeight, while TotalCorrect below counts each correct
            ' response as one. For example, three responses with weights 1, 1 and 2 give
            ' totalResponses 4.
            aResult.Count += respondent.VotingWeight
            totalResponses += respondent.VotingWeight
            ' State here is the value that InternalScore set on the response.
            If respondent.State = TTValueType.Correct Then
                aResults.TotalCorrect += 1
            End If
        Next
        ' The SortedList is iterated in key order. Each Correct result is inserted at position 0
        ' and every other result is appended, so Correct buckets come first.
        For Each aResult In results.Values
            If aResult.ValueType = TTValueType.Correct Then
                aResults.InsertResult(aResult.Key, aResult, 0)
            Else
                aResults.AddResult(aResult.Key, aResult)
            End If
        Next
        ' When only one bucket exists and it is Correct or Incorrect, an empty opposite bucket is
        ' added, so the output always has both sides.
        If aResults.Results.Count = 1 Then
            If aResults.Results(0).ValueType = TTValueType.Correct Then
                ' Since the group is made for correct OR incorrect, add a dummy incorrect so the data shows correctly on the client
                aResult = New TTResult(My.Resources.Localization.Incorrect, Nothing, 0)
                aResult.ValueType = TTValueType.Incorrect
                aResult.PointResponses = New List(Of PointResponse)
                aResult.Key = "incorrect"
                aResults.AddResult(aResult.Key, aResult)
            ElseIf aResults.Results(0).ValueType = TTValueType.Incorrect Then
                ' Since the group is made for correct OR incorrect, add a dummy correct so the data shows correctly on the client
                aResult = New TTResult(My.Resources.Localization.Correct, Nothing, 0)
                aResult.ValueType = TTValueType.Correct
                aResult.PointResponses = New List(Of PointResponse)
                aResult.Key = "correct"
                aResults.InsertResult(aResult.Key, aResult, 0)
            End If
        End If
        ' Responders and Responses both receive the same weighted total.
        aResults.Participants = GetParticipantListCount(oList)
        aResults.Responders = totalResponses
        aResults.Responses = totalResponses

        Return aResults
    End Function

    ''' <summary>
    ''' Finds which area contains the response's point, sets the response's State and Group, and
    ''' sets its points from the scoring defaults. Invalid responses are returned unchanged.
    ''' </summary>
    Friend Overrides Function InternalScore(response As TTResponse) As Double
        If Not response.Invalid Then
            Dim bHasCorrect As Boolean = False
            Dim point As HotSpotResponse = DirectCast(response, HotSpotResponse)
            ' Any group from an earlier scoring is cleared first, so rescoring starts fresh.
            point.Group = Nothing
            For Each group As HotSpotGroup In _areas
                bHasCorrect = bHasCorrect OrElse group.ValueType = TTValueType.Correct
                ' A later area that also contains the point overwrites an earlier match, unless
                ' the loop has already returned.
                If group.ContainsPoint(point.Point) Then
                    point.State = group.ValueType
                    point.Group = group
                    If group.ValueType = TTValueType.Correct Then
                        response._points = ScoringInfo.Correct
                    ElseIf group.ValueType = TTValueType.Incorrect Then
                        response._points = ScoringInfo.Incorrect
                    End If
                End If
                ' If an area is found, no need to test the rest of the areas
                If bHasCorrect AndAlso point.Group IsNot Nothing Then
                    ' The loop returns once any Correct area has been seen and some area contains
                    ' the point. For example, if the point hits an Incorrect area and a Correct
                    ' area appears later in the list, the loop keeps going until that Correct area
                    ' is reached.
                    Return response.Points
                End If
            Next
            ' If an area isn't found now it never will be, set the point unknown
            If point.Group IsNot Nothing Then
                ' A group was matched but no area is Correct. The State becomes NoValue, while the
                ' points already set from that area are kept.
                response.State = TTValueType.NoValue
            ElseIf bHasCorrect Then
                response.State = TTValueType.Incorrect
                ' There are Correct areas but the point hit none of them, so it scores as
                ' Incorrect. With no Correct areas at all, a miss scores 0 and has no value.
                response._points = ScoringInfo.Incorrect
            Else
                response.State = TTValueType.NoValue
                response._points = 0
            End If

        End If
        Return response.Points
    End Function

    ''' <summary>
    ''' Builds the question's HTML with the image referenced as a file URI. If the path cannot be
    ''' resolved, the img tag gets an empty src.
    ''' </summary>
    Public Overrides Function GetPresentationHTML(Optional showCorrectAnswer As Boolean = True) As String
        Dim sb As New StringBuilder
        BuildHTMLStart(sb)
        BuildHTMLQuestion(sb)
        Dim imagePath As String = GetImageFullPath()
        ' GetImageFullPath returns an absolute path, which is what New Uri needs to produce a file
        ' URI.
        Dim hotSpotImageURI As String = If(imagePath Is Nothing, String.Empty, New Uri(imagePath).ToString)
        sb.AppendLine("<div><img style='max-width: 100%; max-height: 80%;' src='" & hotSpotImageURI & "' /></div>")
        BuildHTMLEnd(sb)
        Return ProcessHTMLForFullPath(sb.ToString)
    End Function

    Public ReadOnly Property Areas As List(Of HotSpotGroup)
        Get
            Return _areas
        End Get
    End Property

    ''' <summary>
    ''' Resolves _image against the working directory, and returns it only if it stays inside that
    ''' directory. It returns Nothing when the path is empty, when it resolves outside the
    ''' directory, or when an exception occurs.
    ''' </summary>
    Private Function GetImageFullPath() As String
        If String.IsNullOrEmpty(_image) Then
            Return Nothing
        End If
        Try
            Dim baseDir As String = Parent.WorkingDirectory
            ' An empty working directory falls back to the current directory.
            If String.IsNullOrEmpty(baseDir) Then
                baseDir = "."
            End If
            Dim basePath As String = IO.Path.GetFullPath(baseDir)
            ' The trailing separator makes the prefix test match whole folder names. For example,
            ' a base of C:\work\ does not accept C:\work2\x.jpg.
            If Not basePath.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then
                basePath &= IO.Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(baseDir, _image))
            ' For example, HotSpotImages\a.jpg under C:\work resolves to
            ' C:\work\HotSpotImages\a.jpg and is returned. A path of ..\a.jpg resolves to C:\a.jpg
            ' and is rejected.
            If fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                Return fullPath
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
End Class
