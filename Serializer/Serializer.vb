''' <summary>
''' The classes that CATALOG.8X and LC&lt;Id&gt;.8X hold, written with BinaryFormatter by
''' Compiler8x and read back through the same classes by the offline simulator. Arrays grown with
''' ReDim Preserve start as Nothing and are used from index 1; the fixed answer and item slots are
''' indexed 1 to 7 and 1 to 10.
''' </summary>
<Serializable()>
Public Class Catalog8x
    Public Products() As Product8x
End Class

<Serializable()>
Public Class Product8x
    Public ProductIdCode As String
    Public EnglishProductName As String
    Public Courses() As Course8x
End Class

<Serializable()>
Public Class Course8x
    Public EnglishCourseName As String
    Public SpanishCourseName As String
    Public LocalizedCourses() As LocalizedCourseInfo8x
End Class

''' <summary>
''' One locality of a course as the catalog lists it, with the settings of the newest
''' P_LocalizedCourse row of that locality.
''' </summary>
<Serializable()>
Public Class LocalizedCourseInfo8x
    Public LocalizedCourseId As Integer
    Public EnglishLocalityName As String
    Public SpanishLocalityName As String
    Public NativeSpanishAvailable As Boolean
    Public SYEEnabled As Boolean
    Public SYEExamTypeId As Integer
    Public SYEMaximumQuestions As Integer
    Public SYEExamTimeLimit As Integer
    Public SYEPassingScore As Integer
    Public SYEQualifyingThreshold As Integer
    Public SYEEnableAdaptiveLearning As Boolean
    Public SYETranslationAvaliable As Boolean
    Public SYERVWMode As Integer
    Public SYERVWShowCorrectAnswer As Boolean
    Public SYERVWShowExplanations As Boolean
    Public SBTEnabled As Boolean
    Public SBTMaximumQuestions As Integer
    Public SBTTranslationAvailable As Boolean
    Public SBTShowExplanations As Boolean
    Public SBTUserCanChangeAnswer As Boolean
    Public SBTAdvanceThreshold As Integer
    Public SBTEnableAdaptiveLearning As Decimal
    Public SBTYellowThreshold As Integer
    Public SBTGreenThreshold As Integer
    Public SBTPassingScore As Integer
    Public SBTShowBookSmartIfAvailable As Boolean
    Public SBTShowCorrectAnswer As Boolean
    Public SBTRVWMode As Integer
    Public SBTRVWShowCorrectAnswer As Boolean
    Public SBTRVWShowExplanations As Boolean
    Public SBTQuizDepth As Integer
    Public OCDEnabled As Boolean
    Public OCDPresentationMode As Integer
    Public ABQEnabled As Boolean
    Public ABQPassingScore As Integer
    Public ABQTranslationAvailable As Boolean
    Public ABQExamTypeId As Integer
    Public ABQMaximumQuestions As Integer
    Public ABQExamTimeLimit As Integer
    Public ABQEnableAdaptiveLearning As Boolean
    Public ABQQualifyingThreshold As Integer
    Public ABQRVWMode As Integer
    Public ABQRVWShowCorrectAnswer As Boolean
    Public ABQRVWShowExplanations As Boolean
    Public CTQEnabled As Boolean
    Public CTQPassingScore As Integer
    Public CTQTranslationAvailable As Boolean
    Public CTQExamTypeId As Integer
    Public CTQMaximumQuestions As Integer
    Public CTQExamTimeLimit As Integer
    Public CTQEnableAdaptiveLearning As Boolean
    Public CTQQualifyingThreshold As Integer
    Public CTQRVWMode As Integer
    Public CTQRVWShowCorrectAnswer As Boolean
    Public CTQRVWShowExplanations As Boolean
End Class

''' <summary>
''' The content of one localized course. TopicId fields hold positions in Topics and
''' QuestionGroupId fields positions in QuestionGroups; NodeId keeps the database Id.
''' </summary>
<Serializable()>
Public Class LocalizedCourse8x
    Public Topics() As Topic8x
    Public QuestionGroups() As QuestionGroup8x
    Public Questions() As Question8x
    Public BonusQuestions() As Question8x
    Public CertificateQuestions() As Question8x
    Public Blocks() As Block8x
    Public Examples() As Example8x
    Public FlashMovies() As FlashMovie8x
    Public fxBulletLists() As fxBulletList8x
    Public Graphics() As Graphic8x
End Class

<Serializable()>
Public Class Topic8x
    Public Ordinal As Integer
    Public TopicId As Integer
    Public NodeId As Integer
    Public Depth As Integer
    Public EnglishTopicName As String
    Public SpanishTopicName As String
    Public MaximumPercentage As Decimal
    Public HoursToComplete As Decimal
End Class

<Serializable()>
Public Class QuestionGroup8x
    Public Ordinal As Integer
    Public TopicId As Integer
    Public NodeId As Integer
    Public Depth As Integer
    Public EnglishQuestionGroupName As String
    Public SpanishQuestionGroupName As String
End Class

<Serializable()>
Public Class Question8x
    Public Ordinal As Integer
    Public TopicId As Integer
    Public QuestionGroupId As Integer
    Public NodeId As Integer
    Public QuestionTypeId As Integer
    Public EnglishQuestion As String
    Public EnglishAnswer(7) As String
    Public EnglishExplanation As String
    Public SpanishQuestion As String
    Public SpanishAnswer(7) As String
    Public SpanishExplanation As String
    Public Answer As Integer
    Public Randomize As Boolean
    Public PreTest As Boolean
End Class

<Serializable()>
Public Class Block8x
    Public Ordinal As Integer
    Public TopicId As Integer
    Public QuestionGroupId As Integer
    Public NodeId As Integer
    Public EnglishContent As String
    Public SpanishContent As String
End Class

<Serializable()>
Public Class Example8x
    Public Ordinal As Integer
    Public TopicId As Integer
    Public NodeId As Integer
    Public EnglishContent As String
    Public SpanishContent As String
End Class

<Serializable()>
Public Class FlashMovie8x
    Public Ordinal As Integer
    Public TopicId As Integer
    Public NodeId As Integer
    Public Version As Integer
    Public SWFEnglishTitle As String
    Public SWFSpanishTitle As String
    Public SWFEnglishDescription As String
    Public SWFSpanishDescription As String
    Public IsChapterSummary As Boolean
End Class

''' <summary>
''' A bullet list with a title and ten item slots per language. Its audio is written beside the
''' course files as &lt;NodeId&gt;_&lt;Version&gt;.mp3.
''' </summary>
<Serializable()>
Public Class fxBulletList8x
    Public Ordinal As Integer
    Public TopicId As Integer
    Public NodeId As Integer
    Public Version As Integer
    Public StyleEnglish As Integer
    Public StyleSpanish As Integer
    Public TitleTextEnglish As String
    Public TitleTextSpanish As String
    Public TitleTimeEnglish As Integer
    Public TitleTimeSpanish As Integer
    Public ItemTextEnglish(10) As String
    Public ItemTextSpanish(10) As String
    Public ItemIndentEnglish(10) As Integer
    Public ItemIndentSpanish(10) As Integer
    Public ItemTimeEnglish(10) As Integer
    Public ItemTimeSpanish(10) As Integer
    Public AudioEnglishTitle As String
    Public AudioSpanishTitle As String
End Class

''' <summary>
''' A course image; its bytes are written as Images/&lt;GraphicId&gt;.png.
''' </summary>
<Serializable()>
Public Class Graphic8x
    Public GraphicId As Integer
    Public GraphicType As String
End Class
