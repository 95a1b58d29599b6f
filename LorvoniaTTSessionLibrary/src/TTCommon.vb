''' <summary>
''' Defines the shared enums and the XML tag names for the session library. The enums give numeric
''' codes for question kinds, session formats, bullet and display styles, scoring modes, participant
''' header fields, submit states, answer values, and progress or error reports. The Friend module
''' XMLTags holds the lowercase element and attribute names. Several enum members are aliases that
''' share a value with another member, so a stored number alone cannot tell which alias was meant.
''' </summary>
Public Enum NumericResponseValueType
    ''' <summary>
    ''' None is 0, which is also what an unset field reads as, and it sets neither of the two bits
    ''' below.
    ''' </summary>
    None = 0
    CorrectOnly = 1
    RangeOnly = 2
    ''' <summary>
    ''' Holds 3, the bitwise Or of CorrectOnly (1) and RangeOnly (2), so (value And RangeOnly)
    ''' &lt;&gt; 0 is true for both RangeOnly and CorrectAndRange.
    ''' </summary>
    CorrectAndRange = 3
End Enum

Public Enum TTBulletStyle
    ''' <summary>
    ''' NUMERIC is 0, so a TTBulletStyle field that is never set reads as NUMERIC.
    ''' </summary>
    NUMERIC = 0
    NUMERIC_ZERO = 1
    ALPHA_UPPER = 2
    ALPHA_LOWER = 3
    ROMAN_UPPER = 4
    ROMAN_LOWER = 5
End Enum

Public Enum TTParticipantDisplay
    ''' <summary>
    ''' NAME is 0, so an unset TTParticipantDisplay field reads as NAME.
    ''' </summary>
    NAME = 0
    DEVICE_ID = 1
    USER_ID = 2
End Enum

Public Enum TTQuestionType
    ''' <summary>
    ''' Unknown is 0, so a question type that is never assigned reads as Unknown rather than any
    ''' real kind.
    ''' </summary>
    Unknown = 0
    SingleResponse = 1
    ' The kinds a template names (TTQuestionListTemplate.TTExternalQuestionType) that are asked
    ' as single-response multiple choice
    MultipleChoice = SingleResponse
    ''' <summary>
    ''' Because these names all equal 1, Enum.ToString on a value of 1 may return any of
    ''' SingleResponse, MultipleChoice, TrueFalse or YesNo, so code that needs the kind as text
    ''' should not depend on which name comes back.
    ''' </summary>
    TrueFalse = SingleResponse
    YesNo = SingleResponse
    MultiResponse = 2
    M2M = 3
    ShortAnswer = 4
    Essay = 5
    Matching = 6
    Numeric = 7
    ''' <summary>
    ''' NumericResponse is another name for 7, so comparing a stored value against either name gives
    ''' the same result.
    ''' </summary>
    NumericResponse = Numeric
    ''' <summary>
    ''' The values are not contiguous, so looping from 0 up to the member count does not reach
    ''' PriorityRanking (9), HotSpot (20) or M2MLegacy (1000).
    ''' </summary>
    PriorityRanking = 9
    HotSpot = 20
    ''' <summary>
    ''' M2MLegacy is 1000, apart from M2M at 3, so the two are different cases in any Select Case on
    ''' this enum.
    ''' </summary>
    M2MLegacy = 1000
End Enum

Public Enum TTScoreCalculation
    ''' <summary>
    ''' SESSION is 0, so an unset TTScoreCalculation reads as SESSION.
    ''' </summary>
    SESSION = 0
    LAST_QUESTION = 1
End Enum

Public Enum TTSessionCode
    ''' <summary>
    ''' Success is 0, so an unset TTSessionCode reads as Success, not Unknown (1).
    ''' </summary>
    Success = 0
    Unknown = 1

    'Progress messages
    LoadingSessionFile = 10
    ''' <summary>
    ''' The progress codes run from 10 to 17 and the error codes from 1001 to 1005, so the range
    ''' alone tells the kind; for example, 16 is CalculatingResults and 1003 is UnknownQuestionType.
    ''' </summary>
    LoadingParticipantList = 11
    LoadingQuestions = 12
    OnQuestion = 13
    OnParticipant = 14
    Scoring = 15
    CalculatingResults = 16
    LoadingResponses = 17

    ' Error messages
    NotSessionFile = 1001
    UnsupportedVersion = 1002
    UnknownQuestionType = 1003
    InvalidQuestionStructure = 1004
    UnknownXMLNode = 1005
End Enum

''' <summary>
''' An unassigned field of this type holds 0, which is DraleZa rather than Unknown (-500).
''' </summary>
Public Enum TTSessionType
    ''' <summary>
    ''' QuestionList, Unknown and Manual are negative while the other values are 0 or above, so a
    ''' sign test splits the two groups.
    ''' </summary>
    QuestionList = -1000
    Unknown = -500
    Manual = -1
    DraleZa = 0
    ' The plain session format, as the tests and other programs name it
    BaseFormat = DraleZa
    TPAW = 1
    RCAW = 2
    ''' <summary>
    ''' LorvoniaKey, TestingPoint and HighStakes run from 1000 to 1002, well apart from TPAW (1) and
    ''' RCAW (2).
    ''' </summary>
    LorvoniaKey = 1000
    TestingPoint = 1001
    HighStakes = 1002
End Enum

Public Enum TTStandardHeaders
    ''' <summary>
    ''' Custom is 0 and the named fields run from 1 to 20 without gaps, so any number outside 0 to
    ''' 20 matches no member; an unset header reads as Custom.
    ''' </summary>
    Custom = 0
    FirstName = 1
    LastName = 2
    VotingWeight = 3
    Address1 = 4
    Address2 = 5
    City = 6
    State = 7
    ZipCode = 8
    Country = 9
    Phone = 10
    Mobile = 11
    Fax = 12
    Company = 13
    Title = 14
    Email = 15
    Department = 16
    StudentID = 17
    InitialPoints = 18
    UserData = 19
    DeviceID = 20
End Enum

Public Enum TTSubmitStatus
    ''' <summary>
    ''' NoSubmit is 0, the value an unset status reads as.
    ''' </summary>
    NoSubmit = 0
    SubmitValid = 1
    SubmitInvalid = 2
    InProgress = 3
End Enum

Public Enum TTValueType
    ''' <summary>
    ''' The sign carries the meaning: -1 is incorrect, 0 is no value and +1 is correct, so an unset
    ''' field reads as NoValue.
    ''' </summary>
    Incorrect = -1
    NoValue = 0
    Correct = 1
End Enum

''' <summary>
''' Friend, so these names are reachable only from code in this assembly. Several constants share a
''' string: kGUID and kQuestionID are both "guid", kCreationDate and kDateCreated are both
''' "datecreated", kTeam and kPLTeam are both "team", kText and kCustomText are both "text", and
''' kVersionQuestion and kQuestion are both "question". A node with one of these names therefore
''' matches each constant in its pair.
''' </summary>
Friend Module XMLTags
    'Session tags
    Public Const kSession As String = "session"
    Public Const kProperties As String = "properties"
    Public Const kQuestionList As String = "questionlist"
    Public Const kQuestions As String = "questions"
    ''' <summary>
    ''' The value is the singular "rationale" although the constant's name is plural, so search
    ''' saved files for the string, not the name.
    ''' </summary>
    Public Const kRationales As String = "rationale"
    Public Const kVersions As String = "versions"
    Public Const kParticipantList As String = "participantlist"
    Public Const kEvents As String = "events"
    Public Const kRankingDatas As String = "rankingdatas"
    Public Const kFeedback As String = "feedback"
    Public Const kResponders As String = "responders"

    'Properties tags
    Public Const kGUID As String = "guid"
    Public Const kSourceID As String = "sourceid"
    Public Const kCreationDate As String = "datecreated"
    Public Const kTTXMLVersion As String = "ttxmlversion"
    Public Const kProduct As String = "product"
    Public Const kProductVersion As String = "productversion"
    Public Const kOS As String = "os"
    Public Const kAnonymous As String = "anonymous"
    Public Const kSimulated As String = "simulated"
    Public Const kMerged As String = "merged"
    Public Const kSeatCount As String = "seatcount"

    'Version tags
    Public Const kVersion As String = "version"
    ''' <summary>
    ''' kVersionCode is the short "code", while kVCode below is "versioncode", so the two are
    ''' different names in the XML.
    ''' </summary>
    Public Const kVersionCode As String = "code"
    Public Const kVersionQuestion As String = "question"
    Public Const kQuestionID As String = "guid"
    Public Const kAnswerMap As String = "answermap"
    Public Const kAnswer As String = "answer"

    'Event tags
    Public Const kEvent = "event"
    Public Const kDescription = "description"
    Public Const kDate = "date"
    Public Const kTime = "time"
    Public Const SESSION_EVENTS As String = "sessionevents"
    Public Const EVENT_TYPE As String = "eventtype"
    Public Const PARAMETERS As String = "parameters"
    Public Const PARAMETER As String = "parameter"
    Public Const PARTICIPANT_EVENTS As String = "participantevents"
    Public Const ATTENDANCE_POLL As String = "attendancepoll"
    Public Const ATTENDANCE_TAG As String = "attendance"

    'Session feedback tags
    Public Const kUserFeedback As String = "userfeedback"
    Public Const kDeviceID As String = "deviceid"

    'Session messages tags
    Public Const kMessage As String = "message"
    Public Const MESSAGES As String = "messages"
    Public Const MESSAGE_TYPE As String = "messagetype"
    Public Const SOURCE_DEVICE_ID As String = "sourcedeviceid"
    Public Const RECIPIENT_DEVICE_ID As String = "recipientdeviceid"

    ' Session grading tags
    Public Const kRepollGUID As String = "repollguid"

    'Question tags
    Public Const kReadOnly As String = "readonly"
    Public Const kQuestionText As String = "questiontext" 'For Legacy only
    Public Const kQuestionHTML As String = "questiontexthtml"
    Public Const kRationaleText As String = "rationaletext"
    Public Const kRationaleHTML As String = "rationalehtml"
    Public Const kStartTime As String = "starttime"
    Public Const kEndTime As String = "endtime"
    Public Const kElapsedTime As String = "elapsedtime"
    Public Const kCountdownTime As String = "countdowntime"
    Public Const kFirstResponseOnly As String = "firstresponseonly"
    Public Const kShowResults As String = "showresults"
    Public Const kResponseGrid As String = "responsegrid"
    Public Const kMultiChoice As String = "multichoice"
    Public Const kCorrectValue As String = "correctvalue"
    Public Const kIncorrectValue As String = "incorrectvalue"
    Public Const kResponseLimit As String = "responselimit"
    Public Const kAllowDuplicates As String = "allowduplicates"
    Public Const kAllOrNothingScoring As String = "allornothingscoring"
    Public Const kBulletStyle As String = "bulletstyle"
    Public Const kCorrectAnswerIndicator As String = "correctanswerindicator"
    Public Const kSpeedScoring As String = "speedscoring"
    Public Const kPicture As String = "picture"
    Public Const kDemographic As String = "demographic"
    Public Const kTeam As String = "team"
    Public Const kGroupName As String = "groupname"
    Public Const kTrueFalse As String = "truefalse"
    Public Const kIncludeInParticipantList As String = "includeinparticipantlist"

    'Question answer data tags
    Public Const kAnswers As String = "answers"
    Public Const kAnswerText As String = "answertext"
    Public Const kAnswerHTML As String = "answerhtml"
    Public Const kValueType As String = "valuetype"
    Public Const kManualValue As String = "manualvalue"
    Public Const kRecordHistory As String = "recordhistory"

    'Essay tags
    Public Const kEssay As String = "essay"

    'Priority ranking tags
    Public Const kPriorityRanking As String = "priorityranking"
    Public Const kResponseWeights As String = "responseweights"
    Public Const kWeight As String = "weight"

    'M2M tags
    Public Const kM2M As String = "m2m"
    Public Const kPeriodLength As String = "periodlength"
    Public Const kPeriodCount As String = "periodcount"
    Public Const kM2MData As String = "m2mdata"
    Public Const kTags As String = "tags"
    Public Const kTag As String = "tag"
    Public Const kName As String = "name"

    ' Hotspot tags
    Public Const kHotSpot As String = "hotspot"
    Public Const kHotSpotImage As String = "image"
    Public Const kWidth As String = "width"
    Public Const kHeight As String = "height"
    Public Const kAreas As String = "areas"
    Public Const kGroup As String = "group"
    Public Const kShapes As String = "shapes"
    Public Const kRectangle As String = "rectangle"
    Public Const kLeft As String = "left"
    Public Const kTop As String = "top"
    Public Const kRight As String = "right"
    Public Const kBottom As String = "bottom"

    ' Short answer tags
    Public Const kShortAnswer As String = "shortanswer"
    Public Const kKeywordValueType As String = "keywordvaluetype"
    Public Const kCaseSensitive As String = "casesensitive"
    Public Const kWordCloud As String = "wordcloud"
    Public Const kKeywords As String = "keywords"
    Public Const kKeyword As String = "keyword"

    'Numeric response tags
    Public Const kNumeric As String = "numeric"
    Public Const kAcceptableValue As String = "acceptablevalue"
    Public Const kMinValue As String = "minvalue"
    Public Const kMaxValue As String = "maxvalue"
    Public Const kNumericValueType As String = "numericvaluetype"

    'Matching tags
    Public Const kMatching As String = "matching"
    Public Const kMatches As String = "matches"
    Public Const kMatch As String = "match"
    Public Const kMatchText As String = "matchtext"
    Public Const kMatchHTML As String = "matchhtml"

    'Files tags
    Public Const kFiles As String = "files"
    Public Const kFile As String = "file"
    Public Const kPath As String = "path"

    'Standards tags
    Public Const kStandards As String = "standards"
    Public Const kStandard As String = "standard"
    Public Const kSource As String = "source"
    Public Const kText As String = "text"

    'Response tags
    Public Const kResponses As String = "responses"
    Public Const kResponse As String = "response"
    Public Const kResponseString As String = "responsestring"
    Public Const kRawResponse As String = "rawresponse"
    Public Const kElapsed As String = "elapsed"
    Public Const kResponseHistory As String = "responsehistory"
    Public Const kEntry As String = "entry"

    'LMS tags
    Public Const kAuto As String = "auto"
    Public Const kLMSSource As String = "lmssource"
    Public Const kLMSURL As String = "lmsurl"
    Public Const kCreated As String = "created"
    Public Const kModified As String = "modified"
    Public Const kRevision As String = "revision"

    'Participant tags
    Public Const kHeaders As String = "headers"
    Public Const kFirstname As String = "firstname"
    Public Const kLastname As String = "lastname"
    Public Const kUserId As String = "userid"
    Public Const kEmail As String = "email"
    Public Const kLorvoniaId As String = "lorvoniaid"
    Public Const kLmsId As String = "lmsid"
    Public Const kActiveLicense As String = "activelicense"
    Public Const kVotingWeight As String = "votingweight"
    Public Const kInitialPoints As String = "initialpoints"
    Public Const kCustom As String = "custom"
    Public Const kPLTeam As String = "team"
    Public Const kOptions As String = "options"
    Public Const kOption As String = "option"
    Public Const kCustomID As String = "id"
    Public Const kCustomText As String = "text"
    Public Const kHidden As String = "hidden"
    Public Const kParticipants As String = "participants"
    Public Const kParticipant As String = "participant"
    Public Const kParticipantId As String = "participantid"
    Public Const kAssignedDevice As String = "assigneddevice"
    Public Const kDevices As String = "devices"
    Public Const kDevice As String = "device"

    'Wagering tags
    Public Const kWagering As String = "wagering"
    Public Const kWagers As String = "wagers"
    Public Const kWager As String = "wager"
    Public Const kPercentage As String = "percentage"
    Public Const kPoints As String = "points"
    Public Const kOriginalWager As String = "originalwager"

    'User tags
    Public Const kResponder As String = "responder"
    Public Const kVCode As String = "versioncode"
    Public Const kDeviceIndex As String = "deviceindex"
    Public Const kTestState As String = "teststate"
    Public Const kIsManual As String = "ismanual"

    'Session Analysis tags
    Public Const kSessionMetaData As String = "sessionmetadata"
    Public Const kQuestionListGUID As String = "questionlistguid"
    Public Const kExcluded As String = "excluded"
    Public Const kSessionType As String = "sessiontype"
    Public Const kQuestionCount As String = "questioncount"
    Public Const kAverageScore As String = "averagescore"
    Public Const kGradeEntries As String = "gradeentries"
    Public Const kGradeEntry As String = "gradeentry"
    Public Const kCalculatedScore As String = "calculatedscore"
    Public Const kOverriddenScore As String = "overriddenscore"
    Public Const kUploadedScore As String = "uploadedscore"
    Public Const kResponseCount As String = "responsecount"
    Public Const DEVICE_FIRST_NAME As String = "devicefirstname"
    Public Const DEVICE_LAST_NAME As String = "devicelastname"
    Public Const DEVICE_USER_ID As String = "deviceuserid"
    Public Const DEVICE_EMAIL As String = "deviceemail"
    ''' <summary>
    ''' These participation constants hold "attendancepoints" and "attendancethreshold", so the XML
    ''' uses attendance rather than participation.
    ''' </summary>
    Public Const kParticipationPoints As String = "attendancepoints"
    Public Const kParticipationThreshold As String = "attendancethreshold"
    Public Const kCalculatedMaxPoints As String = "calculatedmaxpoints"
    Public Const kUpdatableScores As String = "updatablescores"
    Public Const kOverriddenMaxPoints As String = "overriddenmaxpoints"

    'LMS data tags
    Public Const kDateCreated As String = "datecreated"
    Public Const kLMSDescription As String = "lmsdescription"
    Public Const kLastUploadTime As String = "lastuploadtime"

    'Scoring tags
    Public Const kScoring As String = "scoring"

    'Questionlist tags
    Public Const kQuestionGroups As String = "questiongroups"
    Public Const kQuestionGroup As String = "questiongroup"
    Public Const kQuestion As String = "question"
    Public Const kContentFile As String = "contentfile"
    Public Const kQuestionListTemplate As String = "questionlisttemplate"
    Public Const kNumberOfQuestions As String = "numberofquestions"
    Public Const kQuestionType As String = "questiontype"
    Public Const kNumberOfChoices As String = "numberofchoices"
    Public Const kQuestionFont As String = "questionfont"
    Public Const kQuestionFontSize As String = "questionfontsize"
    Public Const kAnswerFont As String = "answerfont"
    Public Const kAnswerFontSize As String = "answerfontsize"
    Public Const kCountdownTimer As String = "countdowntimer"
    Public Const kRankingData As String = "rankingdata"

    'RankingData tags
    Public Const kIsPaired As String = "ispaired"
    Public Const kScale As String = "scale"
    Public Const kXCriteria As String = "xcriteria"
    Public Const kYCriteria As String = "ycriteria"
    Public Const kZCriteria As String = "zcriteria"
    Public Const kItems As String = "items"
    Public Const kItem As String = "item"
    Public Const kQuestionGUID As String = "questionguid"
    Public Const kCriteria As String = "criteria"
    Public Const kFirstItem As String = "firstitem"
    Public Const kSecondItem As String = "seconditem"

    Public Const kQuestionListSource As String = "questionlistsource"
    ''' <summary>
    ''' kSourceName holds "lmsname", so the written name differs from the constant's name.
    ''' </summary>
    Public Const kSourceName As String = "lmsname"
    Public Const kTestId As String = "testid"
    Public Const kMetadata As String = "metadata"
    Public Const kKey As String = "key"
    Public Const kValue As String = "value"

End Module
