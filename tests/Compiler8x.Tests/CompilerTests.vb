Imports System.Drawing
Imports System.IO
Imports Serializer
Imports Xunit

Public Class UsageTests

    <Fact>
    Public Sub FewerThanFourOrAnEmptyArgumentPrintsTheSyntaxAndReturnsOne()
        For Each Arguments As String() In {New String() {}, New String() {"out", "'030'", "", "exammaker"}}
            Dim Printed As String = Nothing
            Dim ExitCode As Integer = CompilerFixture.Capture(Arguments, Printed)
            Assert.Equal(1, ExitCode)
            Assert.Contains("Syntax: Compiler8x ""Path"" ""Products"" ""Server"" ""Database""", Printed)
            Assert.DoesNotContain("Compiling data files", Printed)
        Next
    End Sub

    <Fact>
    Public Sub CodeListKeepsQuotedCommasAndDoubledQuotes()
        Dim Split As Reflection.MethodInfo = GetType(Services).GetMethod("SplitCodeList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Assert.Equal({"A1", "B,2", "O'Neil", "", "C"}, Split.Invoke(Nothing, {"A1, 'B,2', 'O''Neil',, ' C '"}))
        Assert.Empty(Split.Invoke(Nothing, {"  "}))
    End Sub

End Class

Public Class CompileTests
    Implements IClassFixture(Of CompilerFixture)

    Private ReadOnly Run As CompilerFixture

    Public Sub New(ByVal Fixture As CompilerFixture)
        Run = Fixture
        Assert.True(Run.ExitCode = 0, Run.Printed)
    End Sub

    <Fact>
    Public Sub OutputFolderIsEmptiedAndHoldsItsSubfoldersInsidePath()
        Assert.Equal({Run.Output}, Directory.GetFileSystemEntries(Run.Root, "out*"))
        For Each Stale As String In {"old.txt", "Images/9.png", "EnglishContent/MP3/9_1.mp3", "LC99.8X"}
            Assert.False(File.Exists(Path.Combine(Run.Output, Stale)), Stale)
        Next
        Assert.Equal({"EnglishContent", "Images", "SpanishContent"}, Directory.GetDirectories(Run.Output).Select(Function(Folder) Path.GetFileName(Folder)).OrderBy(Function(Name) Name, StringComparer.Ordinal))
        Assert.True(Directory.Exists(Path.Combine(Run.Output, "EnglishContent", "MP3")))
        Assert.True(Directory.Exists(Path.Combine(Run.Output, "SpanishContent", "MP3")))
        Assert.Equal({"CATALOG.8X", "LC2.8X", "LC3.8X"}, Directory.GetFiles(Run.Output).Select(Function(Name) Path.GetFileName(Name)).OrderBy(Function(Name) Name, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub CatalogListsTheAskedProductsWithTheirCoursesAndOfferedLocalities()
        Dim Catalog As Catalog8x = Run.Read("CATALOG.8X")
        Assert.Equal(1, UBound(Catalog.Products))
        Dim Product As Product8x = Catalog.Products(1)
        Assert.Equal("030", Product.ProductIdCode)
        Assert.Equal("Real Estate", Product.EnglishProductName)
        ' Course 2 stands after a NULL course column and is not read.
        Assert.Equal(1, UBound(Product.Courses))
        Assert.Equal("Principios de Bienes Raíces", Product.Courses(1).SpanishCourseName)
        ' Utah is not offered to the simulator; Alabama's newest row (Id 2) gives its settings.
        Dim Localities() As LocalizedCourseInfo8x = Product.Courses(1).LocalizedCourses
        Assert.Equal(2, UBound(Localities))
        Assert.Equal({2, 3}, {Localities(1).LocalizedCourseId, Localities(2).LocalizedCourseId})
        Assert.Equal("Alabama", Localities(1).EnglishLocalityName)
        Assert.Equal("Tejas", Localities(2).SpanishLocalityName)
        Assert.Equal(100, Localities(1).SYEMaximumQuestions)
        Assert.Equal(70, Localities(1).SBTYellowThreshold)
        Assert.Equal(0, Localities(2).SBTYellowThreshold)
        Assert.Equal(2, Localities(1).SYERVWMode)
        Assert.Equal(-1D, Localities(1).SBTEnableAdaptiveLearning)
        Assert.True(Localities(1).SYETranslationAvaliable)
        Assert.False(Localities(1).SYEEnableAdaptiveLearning)
    End Sub

    <Fact>
    Public Sub CourseFileHoldsTheNodeTreeWithTopicAndGroupPlacement()
        Dim Course As LocalizedCourse8x = Run.Read("LC2.8X")
        Assert.Equal({0, 1}, {Course.Topics(1).TopicId, Course.Topics(2).TopicId})
        Assert.Equal(20.5D, Course.Topics(2).MaximumPercentage)
        Assert.Equal(2, Course.QuestionGroups(1).TopicId)
        Assert.Equal("Group 110 (es)", Course.QuestionGroups(1).SpanishQuestionGroupName)
        ' The final exam question stands before the group, the electronic ones inside it.
        Assert.Equal({107, 111, 112}, Course.Questions.Skip(1).Select(Function(Question) Question.NodeId))
        Assert.Equal({0, 1, 1}, Course.Questions.Skip(1).Select(Function(Question) Question.QuestionGroupId))
        Assert.All(Course.Questions.Skip(1), Sub(Question) Assert.Equal(2, Question.TopicId))
        Assert.Equal("English answer 4", Course.Questions(2).EnglishAnswer(4))
        Assert.Equal(2, Course.Questions(2).Answer)
        Assert.Equal(108, Course.BonusQuestions(1).NodeId)
        Assert.Equal(109, Course.CertificateQuestions(1).NodeId)
        Assert.Equal("<p>Block 103</p>", Course.Blocks(1).EnglishContent)
        Assert.Equal("<p>Example 105 (es)</p>", Course.Examples(1).SpanishContent)
        Assert.Equal("Película 106", Course.FlashMovies(1).SWFSpanishTitle)
        Assert.True(Course.FlashMovies(1).IsChapterSummary)
        Dim Bullets As fxBulletList8x = Course.fxBulletLists(1)
        Assert.Equal({104, 2, 3}, {Bullets.NodeId, Bullets.TopicId, Bullets.Version})
        Assert.Equal({"Item 1", "Elemento 2"}, {Bullets.ItemTextEnglish(1), Bullets.ItemTextSpanish(2)})
        Assert.Equal({1, 2}, {Bullets.ItemIndentEnglish(2), Bullets.ItemIndentSpanish(2)})
        Assert.Equal(15000, Bullets.ItemTimeSpanish(10))
        Assert.Equal({301, 302}, Course.Graphics.Skip(1).Select(Function(Graphic) Graphic.GraphicId))
    End Sub

    <Fact>
    Public Sub QuestionGroupEndsAtItsDepthOrAboveAndWithItsCourse()
        ' Alabama (LC2) ends inside a group at depth 3; Texas (LC3) opens with a question at depth 2.
        Dim Course As LocalizedCourse8x = Run.Read("LC3.8X")
        Assert.Equal(202, Course.Questions(1).NodeId)
        Assert.Equal({1, 0}, {Course.Questions(1).TopicId, Course.Questions(1).QuestionGroupId})
        ' A block at the group's depth closes the group.
        Assert.Equal({205, 2, 1}, {Course.Questions(2).NodeId, Course.Questions(2).TopicId, Course.Questions(2).QuestionGroupId})
        Assert.Equal({206, 0}, {Course.Blocks(1).NodeId, Course.Blocks(1).QuestionGroupId})
        ' A topic above the group's depth closes it too: the question under that topic is not in it.
        Assert.Equal({216, 3, 0}, {Course.Questions(5).NodeId, Course.Questions(5).TopicId, Course.Questions(5).QuestionGroupId})
    End Sub

    <Fact>
    Public Sub BulletListAudioIsWrittenPerLanguage()
        Assert.Equal(New Byte() {&H49, &H44, &H33, 3, &H45, &H4E, 2, 104}, File.ReadAllBytes(Path.Combine(Run.Output, "EnglishContent", "MP3", "104_3.mp3")))
        Assert.Equal(New Byte() {&H49, &H44, &H33, 3, &H45, &H53, 3, 207}, File.ReadAllBytes(Path.Combine(Run.Output, "SpanishContent", "MP3", "207_3.mp3")))
    End Sub

    <Fact>
    Public Sub GraphicsAreSavedAsPng()
        For Each Graphic As String In {"301", "302"}
            Dim Data() As Byte = File.ReadAllBytes(Path.Combine(Run.Output, "Images", Graphic & ".png"))
            Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, Data.Take(4))
            Using Image As New Bitmap(New MemoryStream(Data))
                Assert.Equal(If(Graphic = "301", 1, 2), Image.Width)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub LastCourseWithNoLocalizedCourseRowIsDropped()
        Dim Printed As String = Nothing
        Dim Output As String = Path.Combine(Run.Root, "dropped")
        Assert.Equal(0, Run.Main({Output, "'070'", "exammaker"}, Printed))
        Assert.Contains("Success!", Printed)
        ' Path.Combine keeps a rooted second path, so Read opens this run's catalog.
        Dim Catalog As Catalog8x = Run.Read(Path.Combine(Output, "CATALOG.8X"))
        Assert.Equal("070", Catalog.Products(1).ProductIdCode)
        Assert.Equal(1, UBound(Catalog.Products(1).Courses))
        Assert.Equal(2, UBound(Catalog.Products(1).Courses(1).LocalizedCourses))
    End Sub

    <Fact>
    Public Sub TwoCoursesInOneLocalityGetTheirOwnCourseFiles()
        Dim Printed As String = Nothing
        Dim Output As String = Path.Combine(Run.Root, "shared")
        Assert.Equal(0, Run.Main({Output, "'080'", "exammaker"}, Printed))
        Dim Catalog As Catalog8x = Run.Read(Path.Combine(Output, "CATALOG.8X"))
        Dim Alabama() As Integer = Catalog.Products(1).Courses.Skip(1).Select(Function(Listed) Listed.LocalizedCourses(1).LocalizedCourseId).ToArray()
        Assert.Equal({2, 6}, Alabama)
        Dim Course As LocalizedCourse8x = Run.Read(Path.Combine(Output, "LC6.8X"))
        Assert.Equal(601, Course.Topics(1).NodeId)
    End Sub

    <Fact>
    Public Sub RefusedDatabaseOrMissingTablePrintsTheErrorAndReturnsItsNumber()
        For Each Database As String In {"nosuchdb", "empty"}
            Dim Printed As String = Nothing
            Dim ExitCode As Integer = Run.Main({Path.Combine(Run.Root, "failed"), "'030'", Database}, Printed)
            Assert.NotEqual(0, ExitCode)
            Assert.Contains("SqlException", Printed)
            Assert.Contains(If(Database = "empty", "no such table: P_Product", "Cannot open database ""nosuchdb"""), Printed)
            Assert.DoesNotContain("Success!", Printed)
        Next
    End Sub

End Class
