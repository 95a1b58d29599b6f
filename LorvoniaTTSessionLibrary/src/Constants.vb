''' <summary>
''' A Module with no access modifier is Friend, so these constants are visible only inside this
''' assembly.
''' </summary>
Module Constants
    Public Const HTML_TEXT As String = "HTMLTEXT"
    Public Const RUBRIC As String = "RUBRIC"
    Public Const DIFFICULTY As String = "DIFFICULTY"
    Public Const BLOOMS As String = "BLOOMS"
    Public Const CLASSIFICATION As String = "CLASSIFICATION"
    Public Const VALID_ANSWERS As String = "01234567890" 'to conform with theResponseWare class file. (Which is also weird but lets not fix something if its not broke.
    Public Const ANONYMOUS_GARBAGE As String = "AnonymousGarbage"

    Public Const MASTER_VERSION = "MASTER"

    Public Const X_PARAM As String = "x"
    Public Const Y_PARAM As String = "y"
    Public Const Z_PARAM As String = "z"

    ''' <summary>
    ''' Multi-character tokens used in place of line breaks and between result fields.
    ''' </summary>
    Public Const NEW_LINE_SEPARATOR As String = "[;crlf;]"
    Public Const RESULTS_FIELD_SEPARATOR As String = "[;]"
    Public Const DEFAULT_TAG_SEPARATOR As String = ", "
    ''' <summary>
    ''' Ends with a backslash so a file name can be appended directly.
    ''' </summary>
    Public Const SCREENSHOTS_SUB_DIRECTORY As String = "Screenshots\"
    Public Const JPG_EXT As String = ".jpg"

End Module
