Imports System
Imports System.Data
Imports System.Drawing
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
Imports Serializer
''' <summary>
''' Builds the output folder for the offline simulator from the content database. It writes one
''' CATALOG.8X describing products, courses and localized courses, and one LC&lt;Id&gt;.8X per
''' localized course, named by its P_LocalizedCourse row Id. MP3 audio goes into language
''' subfolders and PNG images into Images. Every array this class fills is used from index 1, and
''' slot 0 is never assigned.
''' </summary>
Public Class Services

    ''' <summary>
    ''' Path is the output folder, with or without one trailing backslash, and whatever is already
    ''' in it is deleted. Products is a comma-separated list of product codes, split by
    ''' SplitCodeList. Server and Database go into a Windows-authenticated connection string. The
    ''' catalog is built and written in full before any course file, and the course pass walks only
    ''' what the catalog holds.
    ''' </summary>
    Public Sub Compile8x(ByVal Path As String, ByVal Products As String, ByVal Server As String, ByVal Database As String)

        ' The catalog object built from the database and serialized whole to CATALOG.8X. After it
        ' is written it also drives the second pass. Only the localized courses left in its arrays
        ' get an LC file, so a product, course or locality dropped during the catalog pass never
        ' has content exported.
        Dim mCatalog As Serializer.Catalog8x
        ' Used twice. In the catalog pass it is the last filled slot of Products: it is raised
        ' before each ReDim and lowered when a product is dropped. In the course pass it is reused
        ' as the For loop variable over the same array, so its catalog-pass value is gone by then.
        Dim ProductCounter As Integer
        ' In the catalog pass this counts the courses kept for the current product, and it is
        ' reset to 0 for each product row. In the course pass it is the loop variable over each
        ' product's Courses. Dropped courses step it back, so after the column scan it equals the
        ' number of courses kept for that product.
        Dim CourseCounter As Integer
        ' In the catalog pass this counts the simulator localities of the current course, and it
        ' is reset for each course. In the course pass it is the loop variable over
        ' LocalizedCourses. A value of 0 after the locality query is the signal that the course is
        ' dropped.
        Dim LocalizedCourseCounter As Integer
        ' The row Id that every content query of the course pass filters on, read back from
        ' htLocalizedCourses. It is an Integer, so the string held in the list is converted on
        ' assignment. For example, "57" becomes 57, which is then joined into each query as text
        ' again.
        Dim LCId As Integer
        ' The LocalizedCourseId stored in the catalog. It names the output file LC<Id>.8X and is
        ' also the key used to look up LCId.
        Dim LC8XId As Integer
        ' The object for one localized course. The node pass fills its typed arrays, the graphics
        ' query then adds Graphics, and the whole object is serialized to its LC file. A new
        ' instance is created for each localized course just before its node rows are read.
        Dim mLocalizedCourse As Serializer.LocalizedCourse8x
        ' Each of the ten LC counters that follow tracks the last filled slot of one array of
        ' mLocalizedCourse. They start from 0, so the first item lands in slot 1, and all of them
        ' are set back to 0 before each course's node pass.
        Dim LCTopicsCounter As Integer
        Dim LCQuestionsCounter As Integer
        Dim LCBonusQuestionsCounter As Integer
        Dim LCCertificateQuestionsCounter As Integer
        Dim LCBlocksCounter As Integer
        Dim LCExamplesCounter As Integer
        Dim LCGraphicsCounter As Integer
        Dim LCBulletListsCounter As Integer
        Dim LCFlashMoviesCounter As Integer
        Dim LCQuestionGroupsCounter As Integer
        ' The Temp variables are used in two ways. While a table is loaded, a new object is made
        ' for each row and stored in colList. In the node pass, the same variable receives the
        ' entry fetched from colList by node Id, so that its fields can be copied onto the placed
        ' item.
        Dim TempBlock As Serializer.Block8x
        ' One stream variable serves the catalog file and every LC file in turn. Each use opens
        ' with FileMode.Create, writes one serialized object and closes before the next use.
        Dim mFile As System.IO.FileStream
        ' Maps the P_LocalizedCourse row Id (PID) in the catalog, as text, to the row whose content
        ' the course pass exports, the same PID, also as text.
        Dim htLocalizedCourses As New SortedList
        ' A single BinaryFormatter writes every output file. Each Serialize call writes the whole
        ' object graph of the object passed. Every type reachable from Catalog8x and
        ' LocalizedCourse8x must therefore be serializable, or Serialize throws.
        Dim formatter As New BinaryFormatter
        ' A keyed store of the content loaded for the current localized course. Keys are the
        ' letter k followed by the row Id, for example "k1042". Loading and the node pass build
        ' the key the same way, so a row and its node meet on the same string.
        Dim colList As Collection
        Dim TempFlash As Serializer.FlashMovie8x
        Dim TempfxBulletList As Serializer.fxBulletList8x
        Dim TempQuestion As Serializer.Question8x
        Dim TempQuestionGroup As Serializer.QuestionGroup8x
        Dim TempTopic As Serializer.Topic8x
        ' Open question group state for the node pass. These three are declared once for the whole
        ' run and reset for each localized course with the node pass's other counters. A group is
        ' closed when a later node sits at the group's depth or above it.
        Dim HasGroup As Boolean = False
        Dim CurrentGroupDepth As Integer = 0
        Dim CurrentGroupParent As Integer = 0
        ' intTopicIndex(d) holds the position in Topics of the last Topic node seen at depth d.
        ' Slot 0 stays 0, which is the TopicId that depth-1 nodes receive.
        Dim intTopicIndex() As Integer
        ' intQuestionGroupIndex(d) holds the position in QuestionGroups of the last group node
        ' seen at depth d.
        Dim intQuestionGroupIndex() As Integer

        ' Only the message is printed here. The folder is deleted by the Directory.Delete call
        ' below, and the per-folder file deletes happen in CheckFiles.
        Console.WriteLine("Deleteing Old Files...")

        ' Drops one trailing backslash so the later Path & "/..." joins never put two separators in
        ' a row. For example, "C:\Out\" becomes "C:\Out".
        If Path.Length > 0 Then
            ' Only a backslash is tested, and only once. "C:\Out\\" keeps one trailing backslash,
            ' and "C:\Out/" is left unchanged. An empty Path skips the test, because Chars(-1)
            ' would throw.
            If Path.Chars(Path.Length - 1) = "\" Then Path = Path.Remove(Path.Length - 1, 1)
        End If

        ' An existing folder is removed with everything under it and then recreated empty. Files
        ' from an earlier run, LC*.8X included, therefore cannot satisfy the existence checks in
        ' the course pass. A folder that does not exist yet is created through CheckDirectories.
        If System.IO.Directory.Exists(Path) Then
            ' Passing True removes every file and subfolder under Path. No exception from this
            ' call is caught here, so a file or folder that cannot be deleted ends Compile8x
            ' before any database work starts.
            System.IO.Directory.Delete(Path, True)
            ' Recreating the folder at once leaves an empty Path for CheckFiles, which then only
            ' has to add the five subfolders.
            System.IO.Directory.CreateDirectory(Path)
        End If

        ' Creates the subfolders and empties them. The result is only reported, and the export
        ' continues either way.
        If CheckFiles(Path) Then
            ' Printed when CheckFiles returned True. At that point all five folders exist, and the
            ' two MP3 folders and the Images folder hold no files.
            Console.WriteLine("Output directory is valid!")
        Else
            ' The run continues after this message. A later write into a folder that was not
            ' created throws when it is reached.
            Console.WriteLine("There was a problem with creating the output directory. Please contact your supervisor.")
        End If

        Console.WriteLine("Building Catalog File...")
        ' A new, empty catalog. Its Products array is first sized when the first product row is
        ' read.
        mCatalog = New Serializer.Catalog8x

        ' Starting at 0 puts the first product row in Products(1) and leaves slot 0 unassigned.
        ProductCounter = 0
        ' Integrated Windows authentication is used. Database and Server are inserted into the
        ' string as given.
        Using CN As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
            ' CN stays open while the product reader is read. That covers the whole catalog pass,
            ' all nested course and locality queries included.
            CN.Open()
            ' Each duplicate code becomes its own parameter, but IN still matches a product only
            ' once. "A1, A1" therefore yields one catalog entry for A1.
            Dim ProductCodes As System.Collections.Generic.List(Of String) = SplitCodeList(Products)
            Dim ProductParameterNames As New System.Collections.Generic.List(Of String)
            ' The name list is built with the same indexes as ProductCodes, so name i and code i
            ' are paired when the values are bound below. Three codes give @Code0, @Code1 and
            ' @Code2.
            For intCode As Integer = 0 To ProductCodes.Count - 1
                ProductParameterNames.Add("@Code" & CStr(intCode))
            Next
            ' Each code gets its own parameter, @Code0, @Code1 and so on, so the code text never
            ' becomes part of the SQL. For Products = "A1, 'B,2'" the query ends IN (@Code0,
            ' @Code1), with values A1 and B,2.
            Using cmdComm As New SqlCommand("SELECT * FROM P_Product WHERE Code IN (" & String.Join(", ", ProductParameterNames) & ")", CN)
                For intCode As Integer = 0 To ProductCodes.Count - 1
                    ' AddWithValue takes its type from the value. Each code is therefore sent as a
                    ' string parameter (NVarChar) and compared with the Code column on the server.
                    cmdComm.Parameters.AddWithValue(ProductParameterNames(intCode), ProductCodes(intCode))
                Next
                ' The reader stays on the current product row while all nested queries for that
                ' row run. This is why the CourseId columns can be read again from rsProducts
                ' inside those queries.
                Using rsProducts As SqlDataReader = cmdComm.ExecuteReader()
                    ' One catalog entry per matching product. The query has no ORDER BY, so
                    ' products appear in whatever order the reader returns them.
                    Do While rsProducts.Read
                        ' The counter is incremented before the ReDim, so it is both the number of
                        ' products so far and the index of the slot being filled.
                        ProductCounter = ProductCounter + 1
                        ' Grows the array by one slot per product, using slots from index 1. After
                        ' n products UBound is n and slot 0 is empty.
                        ReDim Preserve mCatalog.Products(ProductCounter)
                        ' Each new slot gets a fresh Product8x before any of its fields is set.
                        mCatalog.Products(ProductCounter) = New Serializer.Product8x
                        mCatalog.Products(ProductCounter).ProductIdCode = rsProducts("Code")
                        mCatalog.Products(ProductCounter).EnglishProductName = rsProducts("Name")
                        ' Reset for each product so that each product's Courses array numbers its
                        ' own courses from slot 1.
                        CourseCounter = 0
                        ' Courses come from columns CourseId01 to CourseId99, in that order.
                        ' Format pads the number, so 7 gives CourseId07. The first NULL column
                        ' ends the scan, so a course listed after a gap is not read.
                        For intCount As Integer = 1 To 99
                            ' The indexer throws for a column name that the result set does not
                            ' have. The scan therefore needs a NULL column to stop on, or all 99
                            ' CourseId columns present in P_Product.
                            If Not IsDBNull(rsProducts("CourseId" + Format(intCount, "00"))) Then
                                ' The course gets a slot before anything is known about it. The
                                ' branches below either keep it, or step the counter back and trim
                                ' the slot again. A course stays only when it has at least one
                                ' simulator locality.
                                CourseCounter = CourseCounter + 1
                                ReDim Preserve mCatalog.Products(ProductCounter).Courses(CourseCounter)
                                ' Each course slot gets a new Course8x. Its names and
                                ' LocalizedCourses are filled only when a P_LocalizedCourse row
                                ' exists for the course.
                                mCatalog.Products(ProductCounter).Courses(CourseCounter) = New Serializer.Course8x
                                ' Each nested query opens its own connection. The product reader
                                ' still holds CN open, and a SqlConnection without MARS allows
                                ' only one open reader at a time. The same holds for CN3 and CN4
                                ' below.
                                Using CN2 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                                    CN2.Open()
                                    ' Course names come from the P_LocalizedCourse row with the
                                    ' highest Id for this course. CInt turns the column into an
                                    ' integer before it is placed in the SQL text.
                                    Using cmdComm2 As New SqlCommand("SELECT TOP 1 CourseName, SpanishCourseName FROM P_LocalizedCourse WHERE CourseId = " & CInt(rsProducts("CourseId" + Format(intCount, "00"))) & " ORDER BY Id DESC", CN2)
                                        Using rsCourse As SqlDataReader = cmdComm2.ExecuteReader()
                                            ' TOP 1 with ORDER BY Id DESC returns at most one row.
                                            ' When Read is False, the course Id has no
                                            ' P_LocalizedCourse rows, and the Else branch drops
                                            ' the course.
                                            If rsCourse.Read Then
                                                ' This query has no TargetSimulator filter. The
                                                ' course names can therefore come from a row of any
                                                ' locality, including one that the locality query
                                                ' below leaves out.
                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).EnglishCourseName = rsCourse("CourseName")
                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).SpanishCourseName = rsCourse("SpanishCourseName")
                                                ' Reset for each course, so each course numbers its
                                                ' LocalizedCourses from slot 1. A value still at 0
                                                ' after the locality query marks the course for
                                                ' removal.
                                                LocalizedCourseCounter = 0
                                                Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                                                    CN3.Open()
                                                    ' Returns one row per locality offered to the
                                                    ' simulator, that is, rows with TargetSimulator = 1.
                                                    ' PID is the highest row Id within that locality,
                                                    ' and it is the row whose settings and content are
                                                    ' exported, and it identifies the localized course.
                                                    ' Rows come back in LocalityName order, which fixes
                                                    ' the order of localized courses in the catalog.
                                                    Using cmdComm3 As New SqlCommand("SELECT MAX(Id) AS PID, MAX(LocalityId) as LocalizedCourseId FROM P_LocalizedCourse WHERE CourseId = " & CInt(rsProducts("CourseId" + Format(intCount, "00"))) & " AND (TargetSimulator = 1) GROUP BY LocalityId ORDER BY MAX(LocalityName) ", CN3)
                                                        ' Each row is one locality of this course. The
                                                        ' course pass later builds one LC file for each PID
                                                        ' listed here.
                                                        Using rsLocalizedCourse As SqlDataReader = cmdComm3.ExecuteReader()
                                                            Do While rsLocalizedCourse.Read
                                                                ' The counter is incremented before the slot is
                                                                ' added, so each locality row fills the next slot
                                                                ' from 1. A course with three simulator localities
                                                                ' fills slots 1, 2 and 3, in LocalityName order.
                                                                LocalizedCourseCounter = LocalizedCourseCounter + 1
                                                                ' SortedList.Add throws on a duplicate key, so this
                                                                ' check guards the add. The key is the PID, so two
                                                                ' courses offered in one locality keep their own rows.
                                                                ' A course listed by several products is added once.
                                                                If Not htLocalizedCourses.Contains(CStr(rsLocalizedCourse("PID"))) Then
                                                                    ' Key and value are the same text. The lookup in the
                                                                    ' course pass therefore gives back the same PID that
                                                                    ' the catalog stores, so LCId always equals LC8XId.
                                                                    ' For PID 57 the entry maps "57" to "57".
                                                                    htLocalizedCourses.Add(CStr(rsLocalizedCourse("PID")), CStr(rsLocalizedCourse("PID")))
                                                                End If
                                                                ' Grows the locality array of the current course by
                                                                ' one. The new slot is filled at once, so no slot
                                                                ' from 1 upward stays empty.
                                                                ReDim Preserve mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter)
                                                                ' Each locality row gets a new
                                                                ' LocalizedCourseInfo8x, and the settings of the PID
                                                                ' row are then copied onto it field by field.
                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter) = New Serializer.LocalizedCourseInfo8x
                                                                ' The catalog stores the row Id (PID), not the
                                                                ' locality Id. The course file name and the
                                                                ' htLocalizedCourses lookup both use this value.
                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).LocalizedCourseId = rsLocalizedCourse("PID")
                                                                Using CN4 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                                                                    ' A fourth connection is opened, because CN, CN2 and
                                                                    ' CN3 each still have a reader open at this point.
                                                                    CN4.Open()
                                                                    ' PID was read from this same table moments earlier,
                                                                    ' so exactly one row is expected and Read is called
                                                                    ' once.
                                                                    Using cmdComm4 As New SqlCommand("SELECT * FROM P_LocalizedCourse WHERE Id = " & CStr(rsLocalizedCourse("PID")), CN4)
                                                                        Using rsLocalizedCourse2 As SqlDataReader = cmdComm4.ExecuteReader
                                                                            rsLocalizedCourse2.Read()
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).EnglishLocalityName = rsLocalizedCourse2("LocalityName")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SpanishLocalityName = rsLocalizedCourse2("SpanishLocalityName")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYEExamTypeId = rsLocalizedCourse2("SYEExamTypeId")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYEMaximumQuestions = rsLocalizedCourse2("SYEMaximumQuestions")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYEExamTimeLimit = rsLocalizedCourse2("SYEExamTimeLimit")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYEPassingScore = rsLocalizedCourse2("SYEPassingScore")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTMaximumQuestions = rsLocalizedCourse2("SBTMaximumQuestions")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTTranslationAvailable = rsLocalizedCourse2("SBTTranslationAvailable")
                                                                            ' The NativeSpanishAvailable property is filled from
                                                                            ' the column NativeSpanishSimulationAvailable. The
                                                                            ' two names differ, so a search for one does not
                                                                            ' find the other.
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).NativeSpanishAvailable = rsLocalizedCourse2("NativeSpanishSimulationAvailable")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTShowExplanations = rsLocalizedCourse2("SBTShowExplanations")
                                                                            ' Nullable thresholds and scores are stored as 0
                                                                            ' when NULL. The other settings columns are copied
                                                                            ' without a NULL check.
                                                                            If Not IsDBNull(rsLocalizedCourse2("SYEQualifyingThreshold")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYEQualifyingThreshold = rsLocalizedCourse2("SYEQualifyingThreshold")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYEQualifyingThreshold = 0
                                                                            End If
                                                                            ' This flag is copied as read.
                                                                            ' SBTEnableAdaptiveLearning below goes through CBool
                                                                            ' and CDec instead, so the two flags do not go
                                                                            ' through the same conversion.
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYEEnableAdaptiveLearning = rsLocalizedCourse2("SYEEnableAdaptiveLearning")
                                                                            ' The property SYETranslationAvaliable is filled
                                                                            ' from the column SYETranslationAvailable. Both
                                                                            ' spellings are used exactly as they stand, and
                                                                            ' renaming either side breaks this line.
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYETranslationAvaliable = rsLocalizedCourse2("SYETranslationAvailable")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYEEnabled = rsLocalizedCourse2("SYEEnabled")
                                                                            ' The value is converted through Decimal and then to
                                                                            ' Integer. CInt rounds halves to the even integer,
                                                                            ' so 2.5 gives 2 and 3.5 gives 4.
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYERVWMode = CInt(CDec(rsLocalizedCourse2("SYERVWMode")))
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYERVWShowCorrectAnswer = rsLocalizedCourse2("SYERVWShowCorrectAnswer")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SYERVWShowExplanations = rsLocalizedCourse2("SYERVWShowExplanations")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTEnabled = rsLocalizedCourse2("SBTEnabled")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTUserCanChangeAnswer = rsLocalizedCourse2("SBTUserCanChangeAnswer")
                                                                            If Not IsDBNull(rsLocalizedCourse2("SBTAdvanceThreshold")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTAdvanceThreshold = rsLocalizedCourse2("SBTAdvanceThreshold")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTAdvanceThreshold = 0
                                                                            End If
                                                                            ' CBool followed by CDec stores True as -1 and False
                                                                            ' as 0, following Visual Basic's Boolean conversion,
                                                                            ' not 1 and 0.
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTEnableAdaptiveLearning = CDec(CBool(rsLocalizedCourse2("SBTEnableAdaptiveLearning")))
                                                                            If Not IsDBNull(rsLocalizedCourse2("SBTYellowThreshold")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTYellowThreshold = rsLocalizedCourse2("SBTYellowThreshold")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTYellowThreshold = 0
                                                                            End If
                                                                            If Not IsDBNull(rsLocalizedCourse2("SBTGreenThreshold")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTGreenThreshold = rsLocalizedCourse2("SBTGreenThreshold")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTGreenThreshold = 0
                                                                            End If
                                                                            If Not IsDBNull(rsLocalizedCourse2("SBTPassingScore")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTPassingScore = rsLocalizedCourse2("SBTPassingScore")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTPassingScore = 0
                                                                            End If
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTShowBookSmartIfAvailable = rsLocalizedCourse2("SBTShowBookSmartIfAvailable")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTShowCorrectAnswer = rsLocalizedCourse2("SBTShowCorrectAnswer")
                                                                            ' SBTRVWMode is assigned as read, without the
                                                                            ' Decimal and Integer step used for SYERVWMode
                                                                            ' above. ABQRVWMode and CTQRVWMode below are copied
                                                                            ' in the same direct way.
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTRVWMode = rsLocalizedCourse2("SBTRVWMode")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTRVWShowCorrectAnswer = rsLocalizedCourse2("SBTRVWShowCorrectAnswer")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTRVWShowExplanations = rsLocalizedCourse2("SBTRVWShowExplanations")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).OCDEnabled = rsLocalizedCourse2("OCDEnabled")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).OCDPresentationMode = rsLocalizedCourse2("OCDPresentationMode")
                                                                            ' The ABQ settings have the same layout as the SYE
                                                                            ' settings: an enabled flag, a passing score with a
                                                                            ' NULL fallback, exam type, maximum questions, time
                                                                            ' limit, an adaptive flag, a qualifying threshold
                                                                            ' with a NULL fallback, and three review settings.
                                                                            ' The CTQ block that follows repeats this layout.
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQEnabled = rsLocalizedCourse2("ABQEnabled")
                                                                            If Not IsDBNull(rsLocalizedCourse2("ABQPassingScore")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQPassingScore = rsLocalizedCourse2("ABQPassingScore")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQPassingScore = 0
                                                                            End If
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQTranslationAvailable = rsLocalizedCourse2("ABQTranslationAvailable")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQExamTypeId = rsLocalizedCourse2("ABQExamTypeId")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQMaximumQuestions = rsLocalizedCourse2("ABQMaximumQuestions")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQExamTimeLimit = rsLocalizedCourse2("ABQExamTimeLimit")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQEnableAdaptiveLearning = rsLocalizedCourse2("ABQEnableAdaptiveLearning")
                                                                            If Not IsDBNull(rsLocalizedCourse2("ABQQualifyingThreshold")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQQualifyingThreshold = rsLocalizedCourse2("ABQQualifyingThreshold")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQQualifyingThreshold = 0
                                                                            End If
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQRVWMode = rsLocalizedCourse2("ABQRVWMode")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQRVWShowCorrectAnswer = rsLocalizedCourse2("ABQRVWShowCorrectAnswer")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).ABQRVWShowExplanations = rsLocalizedCourse2("ABQRVWShowExplanations")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQEnabled = rsLocalizedCourse2("CTQEnabled")
                                                                            If Not IsDBNull(rsLocalizedCourse2("CTQPassingScore")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQPassingScore = rsLocalizedCourse2("CTQPassingScore")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQPassingScore = 0
                                                                            End If
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQTranslationAvailable = rsLocalizedCourse2("CTQTranslationAvailable")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQExamTypeId = rsLocalizedCourse2("CTQExamTypeId")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQMaximumQuestions = rsLocalizedCourse2("CTQMaximumQuestions")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQExamTimeLimit = rsLocalizedCourse2("CTQExamTimeLimit")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQEnableAdaptiveLearning = rsLocalizedCourse2("CTQEnableAdaptiveLearning")
                                                                            If Not IsDBNull(rsLocalizedCourse2("CTQQualifyingThreshold")) Then
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQQualifyingThreshold = rsLocalizedCourse2("CTQQualifyingThreshold")
                                                                            Else
                                                                                mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQQualifyingThreshold = 0
                                                                            End If
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQRVWMode = rsLocalizedCourse2("CTQRVWMode")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQRVWShowCorrectAnswer = rsLocalizedCourse2("CTQRVWShowCorrectAnswer")
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).CTQRVWShowExplanations = rsLocalizedCourse2("CTQRVWShowExplanations")
                                                                            ' Each field set in this block becomes part of
                                                                            ' CATALOG.8X when the catalog is serialized. A field
                                                                            ' added to LocalizedCourseInfo8x must also be
                                                                            ' assigned here. Otherwise it is written with
                                                                            ' whatever value the new object already held.
                                                                            mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).SBTQuizDepth = rsLocalizedCourse2("SBTQuizDepth")
                                                                        End Using
                                                                    End Using
                                                                End Using
                                                            Loop
                                                        End Using
                                                    End Using
                                                End Using
                                                ' A course with no simulator localities is removed.
                                                ' The counter steps back and the ReDim trims the
                                                ' slot, so the next course reuses it.
                                                If LocalizedCourseCounter = 0 Then
                                                    CourseCounter = CourseCounter - 1
                                                End If
                                                ' Runs whether the course was kept or dropped. For a
                                                ' kept third course the array stays 0..3. For a
                                                ' dropped third course it shrinks from 0..3 to 0..2,
                                                ' and the next non-NULL CourseId column fills slot 3
                                                ' again.
                                                ReDim Preserve mCatalog.Products(ProductCounter).Courses(CourseCounter)
                                            Else
                                                ' A course with no P_LocalizedCourse row at all is
                                                ' dropped the same way: the counter steps back and
                                                ' the ReDim trims the slot.
                                                CourseCounter = CourseCounter - 1
                                                ReDim Preserve mCatalog.Products(ProductCounter).Courses(CourseCounter)
                                            End If
                                        End Using
                                    End Using
                                End Using
                            Else
                                Exit For
                            End If
                        Next
                        ' A product left with no courses is dropped the same way, and the ReDim
                        ' trims its slot.
                        If CourseCounter = 0 Then
                            ProductCounter = ProductCounter - 1
                        End If
                        ' Runs for every product row. With two products kept and a third row that
                        ' has no courses, Products goes from 0..3 back to 0..2, and the next
                        ' product row reuses slot 3.
                        ReDim Preserve mCatalog.Products(ProductCounter)
                    Loop
                End Using
            End Using
        End Using

        ' The catalog is serialized whole with BinaryFormatter, and FileMode.Create replaces any
        ' file of that name. It is written before the course files, which are built from the
        ' arrays now in mCatalog.
        mFile = New System.IO.FileStream(Path & "/CATALOG.8X", System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
        ' Only the catalog goes into this file. Course content is serialized separately, with one
        ' LC file per localized course.
        formatter.Serialize(mFile, mCatalog)
        ' Closing flushes the catalog to disk and releases the file before the variable is reused
        ' for the LC files.
        mFile.Close()

        ' Walks the catalog from index 1, the first used slot at every level.
        For ProductCounter = 1 To UBound(mCatalog.Products)
            ' Dropped products and courses were trimmed during the catalog pass. Every product
            ' reached here therefore has at least one course, every course has at least one
            ' localized course, and each inner array exists.
            For CourseCounter = 1 To UBound(mCatalog.Products(ProductCounter).Courses)
                For LocalizedCourseCounter = 1 To UBound(mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses)
                    LC8XId = mCatalog.Products(ProductCounter).Courses(CourseCounter).LocalizedCourses(LocalizedCourseCounter).LocalizedCourseId
                    ' LC8XId is the catalog's row Id and names the file. LCId is the P_LocalizedCourse
                    ' row Id that every content query below filters on.
                    LCId = htLocalizedCourses.Item(CStr(LC8XId))
                    ' Printed before the existence check. A localized course listed under several
                    ' products is announced each time it is reached, but it is built only the
                    ' first time.
                    Console.WriteLine("Building LC" & CStr(LC8XId) & "...")
                    ' Several products can list the same course. This file is written only at the
                    ' end of the block, so if it already exists the localized course was built
                    ' earlier in this run. Each localized course is therefore built once.
                    If Not System.IO.File.Exists(Path & "/LC" & CStr(LC8XId) & ".8X") Then
                        ' Holds every content row of this localized course in one store, keyed "k"
                        ' & Id. Questions, blocks, movies, topics, groups and bullet lists all
                        ' share it. If an Id appears in two tables, the row loaded first is kept,
                        ' following the load order below. The node pass then fetches entries by
                        ' node Id.
                        colList = New Collection

                        ' Each content table is read through its own short-lived connection, which
                        ' is opened and disposed around a single query. All six tables are loaded
                        ' before the node query runs.
                        Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                            CN3.Open()
                            ' Content is loaded before the node pass. Node rows carry only
                            ' placement and names (ordinal, depth, English and Spanish name),
                            ' while the texts and settings come from these tables.
                            Using cmdComm3 = New SqlCommand("SELECT * FROM P_Question WHERE ParentLocalizedCourseId = " & LCId, CN3)
                                Using rsQuestions As SqlDataReader = cmdComm3.ExecuteReader
                                    Do While rsQuestions.Read
                                        ' A fresh object is made for each row, so every key in
                                        ' colList has its own entry.
                                        TempQuestion = New Serializer.Question8x
                                        TempQuestion.QuestionTypeId = rsQuestions("QuestionTypeId")
                                        TempQuestion.EnglishQuestion = rsQuestions("EnglishQuestion")
                                        ' The seven answer slots of each language use indexes 1 to
                                        ' 7 and are not resized here. Question8x itself must
                                        ' therefore create EnglishAnswer and SpanishAnswer with
                                        ' room for index 7.
                                        TempQuestion.EnglishAnswer(1) = rsQuestions("EnglishAnswer1")
                                        TempQuestion.EnglishAnswer(2) = rsQuestions("EnglishAnswer2")
                                        TempQuestion.EnglishAnswer(3) = rsQuestions("EnglishAnswer3")
                                        TempQuestion.EnglishAnswer(4) = rsQuestions("EnglishAnswer4")
                                        TempQuestion.EnglishAnswer(5) = rsQuestions("EnglishAnswer5")
                                        TempQuestion.EnglishAnswer(6) = rsQuestions("EnglishAnswer6")
                                        TempQuestion.EnglishAnswer(7) = rsQuestions("EnglishAnswer7")
                                        TempQuestion.EnglishExplanation = rsQuestions("EnglishExplanation")
                                        TempQuestion.SpanishQuestion = rsQuestions("SpanishQuestion")
                                        TempQuestion.SpanishAnswer(1) = rsQuestions("SpanishAnswer1")
                                        TempQuestion.SpanishAnswer(2) = rsQuestions("SpanishAnswer2")
                                        TempQuestion.SpanishAnswer(3) = rsQuestions("SpanishAnswer3")
                                        TempQuestion.SpanishAnswer(4) = rsQuestions("SpanishAnswer4")
                                        TempQuestion.SpanishAnswer(5) = rsQuestions("SpanishAnswer5")
                                        TempQuestion.SpanishAnswer(6) = rsQuestions("SpanishAnswer6")
                                        TempQuestion.SpanishAnswer(7) = rsQuestions("SpanishAnswer7")
                                        TempQuestion.SpanishExplanation = rsQuestions("SpanishExplanation")
                                        ' Answer and Randomize are copied unchanged. The node pass
                                        ' later copies them onto the placed question together with
                                        ' the texts.
                                        TempQuestion.Answer = rsQuestions("Answer")
                                        TempQuestion.Randomize = rsQuestions("Randomize")
                                        ' A missing PreTest column makes the reader throw, and so
                                        ' does a value that cannot convert. In both cases PreTest
                                        ' is left False.
                                        Try
                                            TempQuestion.PreTest = rsQuestions("PreTest")
                                        Catch
                                            TempQuestion.PreTest = False
                                        End Try
                                        ' Collection.Add throws when the key is already present,
                                        ' so a repeated Id is skipped and the first row wins. The
                                        ' same guard is applied to each table below.
                                        If Not colList.Contains("k" & CStr(rsQuestions("Id"))) Then
                                            ' Passing Nothing for Before and After appends the
                                            ' entry at the end. Only the key matters, because
                                            ' every later read goes through Contains or Item with
                                            ' the same "k" & Id string.
                                            colList.Add(TempQuestion, "k" & CStr(rsQuestions("Id")), Nothing, Nothing)
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using

                        Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                            CN3.Open()
                            ' Blocks are loaded after questions. A P_Block row whose Id matches a
                            ' question already loaded is therefore skipped by the guard below.
                            Using cmdComm3 = New SqlCommand("SELECT * FROM P_Block WHERE ParentLocalizedCourseId = " & LCId, CN3)
                                Using rsBlocks As SqlDataReader = cmdComm3.ExecuteReader
                                    Do While rsBlocks.Read
                                        ' Rows from P_Block also serve the "Block", "TorleTo
                                        ' Bullet List 10" and "Example" nodes in the node pass.
                                        TempBlock = New Serializer.Block8x
                                        ' A block keeps only its two content texts. Ordinal,
                                        ' parent and depth come later from the node row.
                                        TempBlock.EnglishContent = rsBlocks("EnglishContent")
                                        TempBlock.SpanishContent = rsBlocks("SpanishContent")
                                        If Not colList.Contains("k" & CStr(rsBlocks("Id"))) Then
                                            colList.Add(TempBlock, "k" & CStr(rsBlocks("Id")), Nothing, Nothing)
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using

                        Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                            CN3.Open()
                            Using cmdComm3 = New SqlCommand("SELECT * FROM P_FlashMovie WHERE ParentLocalizedCourseId = " & LCId, CN3)
                                Using rsFlashMovies As SqlDataReader = cmdComm3.ExecuteReader
                                    Do While rsFlashMovies.Read
                                        TempFlash = New Serializer.FlashMovie8x
                                        ' The movie's Version is copied onto the placed movie in
                                        ' the node pass.
                                        TempFlash.Version = rsFlashMovies("Version")
                                        TempFlash.SWFEnglishTitle = rsFlashMovies("SWFEnglishTitle")
                                        TempFlash.SWFSpanishTitle = rsFlashMovies("SWFSpanishTitle")
                                        TempFlash.SWFEnglishDescription = rsFlashMovies("SWFEnglishDescription")
                                        TempFlash.SWFSpanishDescription = rsFlashMovies("SWFSpanishDescription")
                                        ' A missing IsChapterSummary column, or a value that
                                        ' cannot convert, leaves the flag False.
                                        Try
                                            TempFlash.IsChapterSummary = rsFlashMovies("IsChapterSummary")
                                        Catch
                                            TempFlash.IsChapterSummary = False
                                        End Try

                                        If Not colList.Contains("k" & CStr(rsFlashMovies("Id"))) Then
                                            colList.Add(TempFlash, "k" & CStr(rsFlashMovies("Id")), Nothing, Nothing)
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using

                        Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                            CN3.Open()
                            Using cmdComm3 = New SqlCommand("SELECT * FROM P_Topic WHERE ParentLocalizedCourseId = " & LCId, CN3)
                                Using rsTopics As SqlDataReader = cmdComm3.ExecuteReader
                                    Do While rsTopics.Read
                                        TempTopic = New Serializer.Topic8x
                                        ' MaximumPercentage is the value the Topic case copies
                                        ' onto the placed topic. The node query does not select
                                        ' such a column.
                                        TempTopic.MaximumPercentage = rsTopics("MaximumPercentage")
                                        TempTopic.HoursToComplete = rsTopics("HoursToComplete")
                                        If Not colList.Contains("k" & CStr(rsTopics("Id"))) Then
                                            colList.Add(TempTopic, "k" & CStr(rsTopics("Id")), Nothing, Nothing)
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using

                        Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                            CN3.Open()
                            Using cmdComm3 = New SqlCommand("SELECT * FROM P_QuestionGroup WHERE ParentLocalizedCourseId = " & LCId, CN3)
                                Using rsQuestionGroups As SqlDataReader = cmdComm3.ExecuteReader
                                    Do While rsQuestionGroups.Read
                                        ' Groups carry no data here. The entry exists so that each
                                        ' group node finds a matching key in the node pass.
                                        TempQuestionGroup = New Serializer.QuestionGroup8x
                                        If Not colList.Contains("k" & CStr(rsQuestionGroups("Id"))) Then
                                            colList.Add(TempQuestionGroup, "k" & CStr(rsQuestionGroups("Id")), Nothing, Nothing)
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using

                        Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                            CN3.Open()
                            Using cmdComm3 = New SqlCommand("SELECT * FROM P_fxBulletList WHERE ParentLocalizedCourseId = " & LCId, CN3)
                                Using rsfxBulletLists As SqlDataReader = cmdComm3.ExecuteReader
                                    Do While rsfxBulletLists.Read
                                        TempfxBulletList = New Serializer.fxBulletList8x

                                        ' Version is used twice. It is copied onto the placed
                                        ' bullet list in the node pass, and it forms part of the
                                        ' MP3 file names written below.
                                        TempfxBulletList.Version = rsfxBulletLists("Version")
                                        ' Several columns are named differently from the
                                        ' properties they fill. Examples are EngStyle, SpanStyle,
                                        ' Item3EngIndent and Item3SpanTime.
                                        TempfxBulletList.StyleEnglish = rsfxBulletLists("EngStyle")
                                        TempfxBulletList.StyleSpanish = rsfxBulletLists("SpanStyle")
                                        TempfxBulletList.TitleTextEnglish = rsfxBulletLists("TitleTextEnglish")
                                        TempfxBulletList.TitleTextSpanish = rsfxBulletLists("TitleTextSpanish")
                                        TempfxBulletList.TitleTimeEnglish = rsfxBulletLists("TitleTimeEnglish")
                                        TempfxBulletList.TitleTimeSpanish = rsfxBulletLists("TitleTimeSpanish")
                                        ' Each language has ten fixed item slots, indexed 1 to 10,
                                        ' and each slot reads its own column.
                                        TempfxBulletList.ItemTextEnglish(1) = rsfxBulletLists("Item1TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(2) = rsfxBulletLists("Item2TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(3) = rsfxBulletLists("Item3TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(4) = rsfxBulletLists("Item4TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(5) = rsfxBulletLists("Item5TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(6) = rsfxBulletLists("Item6TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(7) = rsfxBulletLists("Item7TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(8) = rsfxBulletLists("Item8TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(9) = rsfxBulletLists("Item9TextEnglish")
                                        TempfxBulletList.ItemTextEnglish(10) = rsfxBulletLists("Item10TextEnglish")
                                        TempfxBulletList.ItemTextSpanish(1) = rsfxBulletLists("Item1TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(2) = rsfxBulletLists("Item2TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(3) = rsfxBulletLists("Item3TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(4) = rsfxBulletLists("Item4TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(5) = rsfxBulletLists("Item5TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(6) = rsfxBulletLists("Item6TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(7) = rsfxBulletLists("Item7TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(8) = rsfxBulletLists("Item8TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(9) = rsfxBulletLists("Item9TextSpanish")
                                        TempfxBulletList.ItemTextSpanish(10) = rsfxBulletLists("Item10TextSpanish")
                                        ' Like the text arrays, the indent and time arrays are
                                        ' filled at indexes 1 to 10 without resizing.
                                        ' fxBulletList8x must therefore create all eight item
                                        ' arrays with room for index 10.
                                        TempfxBulletList.ItemIndentEnglish(1) = rsfxBulletLists("Item1EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(2) = rsfxBulletLists("Item2EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(3) = rsfxBulletLists("Item3EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(4) = rsfxBulletLists("Item4EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(5) = rsfxBulletLists("Item5EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(6) = rsfxBulletLists("Item6EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(7) = rsfxBulletLists("Item7EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(8) = rsfxBulletLists("Item8EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(9) = rsfxBulletLists("Item9EngIndent")
                                        TempfxBulletList.ItemIndentEnglish(10) = rsfxBulletLists("Item10EngIndent")
                                        ' Spanish indents are copied unchanged, like the English
                                        ' indents above.
                                        TempfxBulletList.ItemIndentSpanish(1) = rsfxBulletLists("Item1SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(2) = rsfxBulletLists("Item2SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(3) = rsfxBulletLists("Item3SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(4) = rsfxBulletLists("Item4SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(5) = rsfxBulletLists("Item5SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(6) = rsfxBulletLists("Item6SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(7) = rsfxBulletLists("Item7SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(8) = rsfxBulletLists("Item8SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(9) = rsfxBulletLists("Item9SpanIndent")
                                        TempfxBulletList.ItemIndentSpanish(10) = rsfxBulletLists("Item10SpanIndent")
                                        TempfxBulletList.ItemTimeEnglish(1) = rsfxBulletLists("Item1EngTime")
                                        TempfxBulletList.ItemTimeEnglish(2) = rsfxBulletLists("Item2EngTime")
                                        TempfxBulletList.ItemTimeEnglish(3) = rsfxBulletLists("Item3EngTime")
                                        TempfxBulletList.ItemTimeEnglish(4) = rsfxBulletLists("Item4EngTime")
                                        TempfxBulletList.ItemTimeEnglish(5) = rsfxBulletLists("Item5EngTime")
                                        TempfxBulletList.ItemTimeEnglish(6) = rsfxBulletLists("Item6EngTime")
                                        TempfxBulletList.ItemTimeEnglish(7) = rsfxBulletLists("Item7EngTime")
                                        TempfxBulletList.ItemTimeEnglish(8) = rsfxBulletLists("Item8EngTime")
                                        TempfxBulletList.ItemTimeEnglish(9) = rsfxBulletLists("Item9EngTime")
                                        TempfxBulletList.ItemTimeEnglish(10) = rsfxBulletLists("Item10EngTime")
                                        TempfxBulletList.ItemTimeSpanish(1) = rsfxBulletLists("Item1SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(2) = rsfxBulletLists("Item2SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(3) = rsfxBulletLists("Item3SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(4) = rsfxBulletLists("Item4SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(5) = rsfxBulletLists("Item5SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(6) = rsfxBulletLists("Item6SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(7) = rsfxBulletLists("Item7SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(8) = rsfxBulletLists("Item8SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(9) = rsfxBulletLists("Item9SpanTime")
                                        TempfxBulletList.ItemTimeSpanish(10) = rsfxBulletLists("Item10SpanTime")
                                        ' The audio titles are plain columns. The audio bytes are
                                        ' read separately below and go into files, not into the
                                        ' object.
                                        TempfxBulletList.AudioEnglishTitle = rsfxBulletLists("AudioEnglishTitle")
                                        TempfxBulletList.AudioSpanishTitle = rsfxBulletLists("AudioSpanishTitle")

                                        ' Audio goes to <Path>/EnglishContent/MP3 and
                                        ' <Path>/SpanishContent/MP3 under the name
                                        ' <Id>_<Version>.mp3. For example, Id 42 at version 3
                                        ' gives 42_3.mp3 in both folders.
                                        Dim EnglishMP3Folder As String = Path & "/EnglishContent/MP3/"
                                        Dim SpanishMP3Folder As String = Path & "/SpanishContent/MP3/"
                                        ' The same Id text names the MP3 files and, further down,
                                        ' forms the colList key, so a row's audio and its entry
                                        ' share one number. Id 42 gives key "k42" and files named
                                        ' 42_<Version>.mp3.
                                        Dim strId As String = CStr(rsfxBulletLists("Id"))
                                        Dim FileName As String = strId & "_" & TempfxBulletList.Version & ".mp3"
                                        Dim Asset As System.IO.FileStream
                                        Dim AssetContent() As Byte

                                        ' Audio is written only when the column is not NULL. It is
                                        ' written for every bullet-list row of this course,
                                        ' whether or not a node refers to it. A file of the same
                                        ' name is deleted first and rewritten with the current
                                        ' bytes.
                                        If Not rsfxBulletLists.GetValue(rsfxBulletLists.GetOrdinal("AudioEnglish")) Is DBNull.Value Then
                                            If System.IO.File.Exists(EnglishMP3Folder & FileName) Then System.IO.File.Delete(EnglishMP3Folder & FileName)
                                            If Not System.IO.File.Exists(EnglishMP3Folder & FileName) Then
                                                ' FileMode.Create makes a new file, or empties an
                                                ' existing file of the same name, before the bytes
                                                ' are written.
                                                Asset = New System.IO.FileStream(EnglishMP3Folder & FileName, System.IO.FileMode.Create)
                                                ' The column value is used directly as the byte
                                                ' array to write.
                                                AssetContent = rsfxBulletLists.GetValue(rsfxBulletLists.GetOrdinal("AudioEnglish"))
                                                ' Writes the whole array in one call, from offset 0
                                                ' over its full length.
                                                Asset.Write(AssetContent, 0, AssetContent.Length)
                                                ' The file is closed before the next row, so it is
                                                ' complete on disk and no handle stays open from one
                                                ' row to the next.
                                                Asset.Close()
                                                Asset = Nothing
                                            End If
                                        End If

                                        ' The Spanish audio follows the same steps into the
                                        ' Spanish folder, under the same file name as the English
                                        ' audio.
                                        If Not rsfxBulletLists.GetValue(rsfxBulletLists.GetOrdinal("AudioSpanish")) Is DBNull.Value Then
                                            If System.IO.File.Exists(SpanishMP3Folder & FileName) Then System.IO.File.Delete(SpanishMP3Folder & FileName)
                                            If Not System.IO.File.Exists(SpanishMP3Folder & FileName) Then
                                                Asset = New System.IO.FileStream(SpanishMP3Folder & FileName, System.IO.FileMode.Create)
                                                AssetContent = rsfxBulletLists.GetValue(rsfxBulletLists.GetOrdinal("AudioSpanish"))
                                                Asset.Write(AssetContent, 0, AssetContent.Length)
                                                Asset.Close()
                                                Asset = Nothing
                                            End If
                                        End If

                                        ' The audio above is written before this check. A row
                                        ' whose key is already held by an earlier table therefore
                                        ' still writes its MP3 files.
                                        If Not colList.Contains("k" & CStr(rsfxBulletLists("Id"))) Then
                                            colList.Add(TempfxBulletList, "k" & CStr(rsfxBulletLists("Id")), Nothing, Nothing)
                                        End If

                                    Loop
                                End Using
                            End Using
                        End Using

                        Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                            CN3.Open()
                            ' Node rows in Ordinal order define the course tree. Depth gives
                            ' nesting: a node at depth d belongs to the last Topic seen at depth d
                            ' - 1. The ordering of this query is therefore what builds the
                            ' hierarchy.
                            Using cmdComm3 = New SqlCommand("SELECT Id, EnglishName, SpanishName, NodeTypeName, DataTableName, Ordinal, Depth FROM P_Node WHERE (ParentLocalizedCourseId = " & LCId & ") ORDER BY Ordinal", CN3)
                                Using rsNode As SqlDataReader = cmdComm3.ExecuteReader
                                    ' The counters listed here, the open group and the two index
                                    ' arrays restart for each localized course.
                                    mLocalizedCourse = New Serializer.LocalizedCourse8x
                                    LCTopicsCounter = 0
                                    LCQuestionsCounter = 0
                                    LCBonusQuestionsCounter = 0
                                    LCCertificateQuestionsCounter = 0
                                    LCBlocksCounter = 0
                                    LCExamplesCounter = 0
                                    LCGraphicsCounter = 0
                                    LCBulletListsCounter = 0
                                    LCQuestionGroupsCounter = 0
                                    LCFlashMoviesCounter = 0
                                    HasGroup = False
                                    CurrentGroupDepth = 0
                                    CurrentGroupParent = 0
                                    ' Each index array restarts as a single slot 0 holding 0.
                                    intTopicIndex = Nothing
                                    ReDim intTopicIndex(0)
                                    intQuestionGroupIndex = Nothing
                                    ReDim intQuestionGroupIndex(0)
                                    ' One row per node, in ascending Ordinal. Each row is placed
                                    ' using the state left by the rows before it: the topic index
                                    ' array, the group index array and the open group.
                                    Do While rsNode.Read
                                        ' Node types not named in a Case below are skipped without
                                        ' output.
                                        Select Case CStr(rsNode("NodeTypeName"))
                                            Case "Topic"
                                                ' A node at the open group's depth or above it ends
                                                ' the group. Deeper nodes stay inside it. Every
                                                ' non-group case below applies the same rule before
                                                ' placing its node.
                                                If HasGroup = True Then
                                                    ' Worked example: with a group open at depth 2, a
                                                    ' node at depth 3 stays in the group. A Topic at
                                                    ' depth 2 or at depth 1 closes the group before the
                                                    ' topic is placed.
                                                    If CInt(rsNode("Depth")) <= CurrentGroupDepth Then
                                                        HasGroup = False
                                                        CurrentGroupDepth = 0
                                                        CurrentGroupParent = 0
                                                    End If
                                                End If
                                                ' The counter is incremented before the slot is
                                                ' added, so each topic's position in Topics follows
                                                ' the order in which topics appear. The third Topic
                                                ' node becomes Topics(3).
                                                LCTopicsCounter = LCTopicsCounter + 1
                                                ReDim Preserve mLocalizedCourse.Topics(LCTopicsCounter)
                                                mLocalizedCourse.Topics(LCTopicsCounter) = New Serializer.Topic8x
                                                ' Resizing to this depth keeps entries for this
                                                ' level and above. It discards any deeper entries
                                                ' left over from an earlier branch.
                                                ReDim Preserve intTopicIndex(CInt(rsNode("Depth")))
                                                ' Records this topic as the parent for nodes at the
                                                ' next depth.
                                                intTopicIndex(CInt(rsNode("Depth"))) = LCTopicsCounter
                                                ' The node Id must have been loaded from P_Topic. A
                                                ' missing key, or an entry of another content type,
                                                ' makes this line throw.
                                                TempTopic = colList.Item("k" & CStr(rsNode("Id")))
                                                ' Nodes arrive in Ordinal order, so each array is
                                                ' itself in ascending Ordinal order. Ordinal values
                                                ' are shared across node types, so they can be used
                                                ' to merge the arrays back into one sequence.
                                                mLocalizedCourse.Topics(LCTopicsCounter).Ordinal = rsNode("Ordinal")
                                                ' TopicId is the parent topic's position in Topics,
                                                ' not a database Id; NodeId keeps the database Id.
                                                ' For example, Topic A at depth 1 becomes Topics(1)
                                                ' with TopicId 0. Topic B at depth 2 beneath it
                                                ' becomes Topics(2) with TopicId 1. A question at
                                                ' depth 3 then gets TopicId 2.
                                                mLocalizedCourse.Topics(LCTopicsCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                ' NodeId keeps the database Id. The TopicId of other
                                                ' items refers to positions in Topics, so the two
                                                ' values belong to different number spaces.
                                                mLocalizedCourse.Topics(LCTopicsCounter).NodeId = CInt(rsNode("Id"))
                                                mLocalizedCourse.Topics(LCTopicsCounter).EnglishTopicName = rsNode("EnglishName")
                                                mLocalizedCourse.Topics(LCTopicsCounter).SpanishTopicName = rsNode("SpanishName")
                                                ' The topic's percentage comes from the P_Topic
                                                ' entry fetched above. Its names and depth come from
                                                ' the node row.
                                                mLocalizedCourse.Topics(LCTopicsCounter).MaximumPercentage = TempTopic.MaximumPercentage
                                                ' Depth is stored with the topic, so the nesting can
                                                ' be read from the array without the index arrays
                                                ' used during this pass.
                                                mLocalizedCourse.Topics(LCTopicsCounter).Depth = CInt(rsNode("Depth"))
                                            ' A group node does not close a group that is already
                                            ' open. It replaces that group's depth and parent.
                                            Case "Question Group"
                                                ' Groups are numbered in the order they appear, so
                                                ' the first group node becomes QuestionGroups(1).
                                                LCQuestionGroupsCounter = LCQuestionGroupsCounter + 1
                                                ReDim Preserve mLocalizedCourse.QuestionGroups(LCQuestionGroupsCounter)
                                                mLocalizedCourse.QuestionGroups(LCQuestionGroupsCounter) = New Serializer.QuestionGroup8x
                                                ' Follows the same resize rule as for topics:
                                                ' entries at this depth and above it stay, and
                                                ' deeper entries are dropped.
                                                ReDim Preserve intQuestionGroupIndex(CInt(rsNode("Depth")))
                                                ' Records this group for the items one level below
                                                ' it, which read intQuestionGroupIndex at depth - 1.
                                                intQuestionGroupIndex(CInt(rsNode("Depth"))) = LCQuestionGroupsCounter
                                                ' The fetch throws when the node Id was not loaded.
                                                ' Each group node therefore needs a matching
                                                ' P_QuestionGroup row in this course.
                                                TempQuestionGroup = colList.Item("k" & CStr(rsNode("Id")))
                                                mLocalizedCourse.QuestionGroups(LCQuestionGroupsCounter).Ordinal = rsNode("Ordinal")
                                                ' The group's TopicId is the topic one level up,
                                                ' read from intTopicIndex at depth - 1 in the same
                                                ' way as a topic's parent.
                                                mLocalizedCourse.QuestionGroups(LCQuestionGroupsCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                mLocalizedCourse.QuestionGroups(LCQuestionGroupsCounter).NodeId = CInt(rsNode("Id"))
                                                mLocalizedCourse.QuestionGroups(LCQuestionGroupsCounter).EnglishQuestionGroupName = rsNode("EnglishName")
                                                mLocalizedCourse.QuestionGroups(LCQuestionGroupsCounter).SpanishQuestionGroupName = rsNode("SpanishName")
                                                mLocalizedCourse.QuestionGroups(LCQuestionGroupsCounter).Depth = CInt(rsNode("Depth"))
                                                ' Opens a group. Items that follow at a deeper depth
                                                ' go into it until a node at this depth or above it
                                                ' appears.
                                                ' CurrentGroupParent keeps the topic above the group
                                                ' for those items.
                                                HasGroup = True
                                                CurrentGroupDepth = CInt(rsNode("Depth"))
                                                CurrentGroupParent = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                            ' Both node types go into the same Questions array.
                                            Case "Electronic Question", "Final Exam Question"
                                                If HasGroup = True Then
                                                    If CInt(rsNode("Depth")) <= CurrentGroupDepth Then
                                                        HasGroup = False
                                                        CurrentGroupDepth = 0
                                                        CurrentGroupParent = 0
                                                    End If
                                                End If

                                                ' Electronic questions and final exam questions
                                                ' share one counter, so they are numbered together
                                                ' in the order their nodes appear.
                                                LCQuestionsCounter = LCQuestionsCounter + 1
                                                ReDim Preserve mLocalizedCourse.Questions(LCQuestionsCounter)
                                                ' The placed question is a new object. Its content
                                                ' is copied field by field from the loaded entry,
                                                ' while Ordinal, TopicId, QuestionGroupId and NodeId
                                                ' come from the node row and the group state.
                                                mLocalizedCourse.Questions(LCQuestionsCounter) = New Serializer.Question8x

                                                ' The node Id must map to a Question8x entry, which
                                                ' in practice is a P_Question row of the same
                                                ' course. A missing key, or an entry of another
                                                ' type, makes this fetch throw.
                                                TempQuestion = colList.Item("k" & CStr(rsNode("Id")))

                                                mLocalizedCourse.Questions(LCQuestionsCounter).Ordinal = rsNode("Ordinal")
                                                ' Outside a group, the parent is the topic one level
                                                ' up and QuestionGroupId is 0. Inside a group,
                                                ' TopicId is the group's parent topic, and
                                                ' QuestionGroupId is the group's position in
                                                ' QuestionGroups, read at depth - 1. For example, a
                                                ' group at depth 2 under Topics(1) stored as
                                                ' QuestionGroups(1) gives a question at depth 3
                                                ' TopicId 1 and QuestionGroupId 1.
                                                If Not HasGroup Then
                                                    mLocalizedCourse.Questions(LCQuestionsCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                    mLocalizedCourse.Questions(LCQuestionsCounter).QuestionGroupId = 0
                                                Else
                                                    mLocalizedCourse.Questions(LCQuestionsCounter).TopicId = CurrentGroupParent
                                                    mLocalizedCourse.Questions(LCQuestionsCounter).QuestionGroupId = intQuestionGroupIndex(CInt(rsNode("Depth")) - 1)
                                                End If
                                                mLocalizedCourse.Questions(LCQuestionsCounter).NodeId = CInt(rsNode("Id"))
                                                ' Every field from here to PreTest is content loaded
                                                ' from P_Question. A field added to Question8x and
                                                ' loaded above must also be copied here and in the
                                                ' Bonus and Certificate cases, or the placed
                                                ' question does not get it.
                                                mLocalizedCourse.Questions(LCQuestionsCounter).QuestionTypeId = TempQuestion.QuestionTypeId
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishQuestion = TempQuestion.EnglishQuestion
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishAnswer(1) = TempQuestion.EnglishAnswer(1)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishAnswer(2) = TempQuestion.EnglishAnswer(2)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishAnswer(3) = TempQuestion.EnglishAnswer(3)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishAnswer(4) = TempQuestion.EnglishAnswer(4)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishAnswer(5) = TempQuestion.EnglishAnswer(5)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishAnswer(6) = TempQuestion.EnglishAnswer(6)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishAnswer(7) = TempQuestion.EnglishAnswer(7)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).EnglishExplanation = TempQuestion.EnglishExplanation
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishQuestion = TempQuestion.SpanishQuestion
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishAnswer(1) = TempQuestion.SpanishAnswer(1)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishAnswer(2) = TempQuestion.SpanishAnswer(2)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishAnswer(3) = TempQuestion.SpanishAnswer(3)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishAnswer(4) = TempQuestion.SpanishAnswer(4)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishAnswer(5) = TempQuestion.SpanishAnswer(5)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishAnswer(6) = TempQuestion.SpanishAnswer(6)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishAnswer(7) = TempQuestion.SpanishAnswer(7)
                                                mLocalizedCourse.Questions(LCQuestionsCounter).SpanishExplanation = TempQuestion.SpanishExplanation
                                                mLocalizedCourse.Questions(LCQuestionsCounter).Answer = TempQuestion.Answer
                                                mLocalizedCourse.Questions(LCQuestionsCounter).Randomize = TempQuestion.Randomize
                                                mLocalizedCourse.Questions(LCQuestionsCounter).PreTest = TempQuestion.PreTest

                                            ' Same placement and copy as for Questions, into
                                            ' BonusQuestions.
                                            Case "Bonus Question"
                                                If HasGroup = True Then
                                                    If CInt(rsNode("Depth")) <= CurrentGroupDepth Then
                                                        HasGroup = False
                                                        CurrentGroupDepth = 0
                                                        CurrentGroupParent = 0
                                                    End If
                                                End If
                                                ' Bonus questions have their own counter and array,
                                                ' so they are numbered from 1 separately from
                                                ' Questions.
                                                LCBonusQuestionsCounter = LCBonusQuestionsCounter + 1
                                                ReDim Preserve mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter) = New Serializer.Question8x

                                                ' Same lookup as for regular questions: the node Id
                                                ' must map to a loaded Question8x entry.
                                                TempQuestion = colList.Item("k" & CStr(rsNode("Id")))
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).Ordinal = rsNode("Ordinal")
                                                If Not HasGroup Then
                                                    mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                    mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).QuestionGroupId = 0
                                                Else
                                                    mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).TopicId = CurrentGroupParent
                                                    mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).QuestionGroupId = intQuestionGroupIndex(CInt(rsNode("Depth")) - 1)
                                                End If
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).NodeId = CInt(rsNode("Id"))
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).QuestionTypeId = TempQuestion.QuestionTypeId
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishQuestion = TempQuestion.EnglishQuestion
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishAnswer(1) = TempQuestion.EnglishAnswer(1)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishAnswer(2) = TempQuestion.EnglishAnswer(2)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishAnswer(3) = TempQuestion.EnglishAnswer(3)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishAnswer(4) = TempQuestion.EnglishAnswer(4)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishAnswer(5) = TempQuestion.EnglishAnswer(5)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishAnswer(6) = TempQuestion.EnglishAnswer(6)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishAnswer(7) = TempQuestion.EnglishAnswer(7)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).EnglishExplanation = TempQuestion.EnglishExplanation
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishQuestion = TempQuestion.SpanishQuestion
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishAnswer(1) = TempQuestion.SpanishAnswer(1)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishAnswer(2) = TempQuestion.SpanishAnswer(2)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishAnswer(3) = TempQuestion.SpanishAnswer(3)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishAnswer(4) = TempQuestion.SpanishAnswer(4)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishAnswer(5) = TempQuestion.SpanishAnswer(5)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishAnswer(6) = TempQuestion.SpanishAnswer(6)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishAnswer(7) = TempQuestion.SpanishAnswer(7)
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).SpanishExplanation = TempQuestion.SpanishExplanation
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).Answer = TempQuestion.Answer
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).Randomize = TempQuestion.Randomize
                                                mLocalizedCourse.BonusQuestions(LCBonusQuestionsCounter).PreTest = TempQuestion.PreTest
                                            ' Same placement and copy as for Questions, into
                                            ' CertificateQuestions.
                                            Case "Certificate Question"
                                                If HasGroup = True Then
                                                    If CInt(rsNode("Depth")) <= CurrentGroupDepth Then
                                                        HasGroup = False
                                                        CurrentGroupDepth = 0
                                                        CurrentGroupParent = 0
                                                    End If
                                                End If
                                                ' Certificate questions, like bonus questions, have
                                                ' a separate counter and array numbered from 1.
                                                LCCertificateQuestionsCounter = LCCertificateQuestionsCounter + 1
                                                ReDim Preserve mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter) = New Serializer.Question8x

                                                TempQuestion = colList.Item("k" & CStr(rsNode("Id")))
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).Ordinal = rsNode("Ordinal")
                                                If Not HasGroup Then
                                                    mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                    mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).QuestionGroupId = 0
                                                Else
                                                    mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).TopicId = CurrentGroupParent
                                                    mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).QuestionGroupId = intQuestionGroupIndex(CInt(rsNode("Depth")) - 1)
                                                End If
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).NodeId = CInt(rsNode("Id"))
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).QuestionTypeId = TempQuestion.QuestionTypeId
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishQuestion = TempQuestion.EnglishQuestion
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishAnswer(1) = TempQuestion.EnglishAnswer(1)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishAnswer(2) = TempQuestion.EnglishAnswer(2)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishAnswer(3) = TempQuestion.EnglishAnswer(3)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishAnswer(4) = TempQuestion.EnglishAnswer(4)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishAnswer(5) = TempQuestion.EnglishAnswer(5)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishAnswer(6) = TempQuestion.EnglishAnswer(6)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishAnswer(7) = TempQuestion.EnglishAnswer(7)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).EnglishExplanation = TempQuestion.EnglishExplanation
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishQuestion = TempQuestion.SpanishQuestion
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishAnswer(1) = TempQuestion.SpanishAnswer(1)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishAnswer(2) = TempQuestion.SpanishAnswer(2)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishAnswer(3) = TempQuestion.SpanishAnswer(3)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishAnswer(4) = TempQuestion.SpanishAnswer(4)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishAnswer(5) = TempQuestion.SpanishAnswer(5)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishAnswer(6) = TempQuestion.SpanishAnswer(6)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishAnswer(7) = TempQuestion.SpanishAnswer(7)
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).SpanishExplanation = TempQuestion.SpanishExplanation
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).Answer = TempQuestion.Answer
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).Randomize = TempQuestion.Randomize
                                                mLocalizedCourse.CertificateQuestions(LCCertificateQuestionsCounter).PreTest = TempQuestion.PreTest
                                            ' The 10-item bullet list node is read as a Block8x,
                                            ' so its Id must have been loaded from P_Block, not
                                            ' from P_fxBulletList.
                                            Case "Block", "TorleTo Bullet List 10"
                                                If HasGroup = True Then
                                                    If CInt(rsNode("Depth")) <= CurrentGroupDepth Then
                                                        HasGroup = False
                                                        CurrentGroupDepth = 0
                                                        CurrentGroupParent = 0
                                                    End If
                                                End If
                                                ' Both node types share the Blocks counter and
                                                ' array, so they are numbered together in node
                                                ' order.
                                                LCBlocksCounter = LCBlocksCounter + 1
                                                ReDim Preserve mLocalizedCourse.Blocks(LCBlocksCounter)
                                                mLocalizedCourse.Blocks(LCBlocksCounter) = New Serializer.Block8x

                                                TempBlock = colList.Item("k" & CStr(rsNode("Id")))

                                                mLocalizedCourse.Blocks(LCBlocksCounter).Ordinal = rsNode("Ordinal")
                                                If Not HasGroup Then
                                                    mLocalizedCourse.Blocks(LCBlocksCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                    mLocalizedCourse.Blocks(LCBlocksCounter).QuestionGroupId = 0
                                                Else
                                                    mLocalizedCourse.Blocks(LCBlocksCounter).TopicId = CurrentGroupParent
                                                    mLocalizedCourse.Blocks(LCBlocksCounter).QuestionGroupId = intQuestionGroupIndex(CInt(rsNode("Depth")) - 1)
                                                End If
                                                mLocalizedCourse.Blocks(LCBlocksCounter).NodeId = CInt(rsNode("Id"))
                                                ' Only the two content texts come from the loaded
                                                ' block. Every other field is placement taken from
                                                ' the node.
                                                mLocalizedCourse.Blocks(LCBlocksCounter).EnglishContent = TempBlock.EnglishContent
                                                mLocalizedCourse.Blocks(LCBlocksCounter).SpanishContent = TempBlock.SpanishContent
                                            Case "TorleTo Bullet List"
                                                If HasGroup = True Then
                                                    If CInt(rsNode("Depth")) <= CurrentGroupDepth Then
                                                        HasGroup = False
                                                        CurrentGroupDepth = 0
                                                        CurrentGroupParent = 0
                                                    End If
                                                End If
                                                ' Unlike the other cases, a node with no content row
                                                ' is reported on the console and skipped, rather
                                                ' than throwing.
                                                If colList.Contains("k" & CStr(rsNode("Id"))) Then
                                                    ' The counter moves only when data exists, so a
                                                    ' bullet-list node without content leaves no empty
                                                    ' slot behind.
                                                    LCBulletListsCounter = LCBulletListsCounter + 1
                                                    ReDim Preserve mLocalizedCourse.fxBulletLists(LCBulletListsCounter)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter) = New Serializer.fxBulletList8x

                                                    ' The fetched entry holds the values read from
                                                    ' P_fxBulletList, including the ten item slots of
                                                    ' each language. They are copied over one by one
                                                    ' below.
                                                    TempfxBulletList = colList.Item("k" & CStr(rsNode("Id")))
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).Ordinal = rsNode("Ordinal")
                                                    ' Bullet lists, examples and movies always take the
                                                    ' topic one level up, even inside an open group.
                                                    ' They get no QuestionGroupId.
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).NodeId = CInt(rsNode("Id"))

                                                    ' The copied Version is the same value used in the
                                                    ' <Id>_<Version>.mp3 names written during loading,
                                                    ' and NodeId is that same Id. NodeId and Version
                                                    ' together therefore give the audio file name:
                                                    ' NodeId 42 with Version 3 gives 42_3.mp3.
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).Version = TempfxBulletList.Version
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).StyleEnglish = TempfxBulletList.StyleEnglish
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).StyleSpanish = TempfxBulletList.StyleSpanish
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).TitleTextEnglish = TempfxBulletList.TitleTextEnglish
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).TitleTextSpanish = TempfxBulletList.TitleTextSpanish
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).TitleTimeEnglish = TempfxBulletList.TitleTimeEnglish
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).TitleTimeSpanish = TempfxBulletList.TitleTimeSpanish
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(1) = TempfxBulletList.ItemTextEnglish(1)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(2) = TempfxBulletList.ItemTextEnglish(2)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(3) = TempfxBulletList.ItemTextEnglish(3)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(4) = TempfxBulletList.ItemTextEnglish(4)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(5) = TempfxBulletList.ItemTextEnglish(5)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(6) = TempfxBulletList.ItemTextEnglish(6)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(7) = TempfxBulletList.ItemTextEnglish(7)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(8) = TempfxBulletList.ItemTextEnglish(8)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(9) = TempfxBulletList.ItemTextEnglish(9)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextEnglish(10) = TempfxBulletList.ItemTextEnglish(10)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(1) = TempfxBulletList.ItemTextSpanish(1)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(2) = TempfxBulletList.ItemTextSpanish(2)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(3) = TempfxBulletList.ItemTextSpanish(3)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(4) = TempfxBulletList.ItemTextSpanish(4)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(5) = TempfxBulletList.ItemTextSpanish(5)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(6) = TempfxBulletList.ItemTextSpanish(6)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(7) = TempfxBulletList.ItemTextSpanish(7)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(8) = TempfxBulletList.ItemTextSpanish(8)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(9) = TempfxBulletList.ItemTextSpanish(9)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTextSpanish(10) = TempfxBulletList.ItemTextSpanish(10)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(1) = TempfxBulletList.ItemIndentEnglish(1)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(2) = TempfxBulletList.ItemIndentEnglish(2)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(3) = TempfxBulletList.ItemIndentEnglish(3)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(4) = TempfxBulletList.ItemIndentEnglish(4)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(5) = TempfxBulletList.ItemIndentEnglish(5)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(6) = TempfxBulletList.ItemIndentEnglish(6)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(7) = TempfxBulletList.ItemIndentEnglish(7)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(8) = TempfxBulletList.ItemIndentEnglish(8)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(9) = TempfxBulletList.ItemIndentEnglish(9)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentEnglish(10) = TempfxBulletList.ItemIndentEnglish(10)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(1) = TempfxBulletList.ItemTimeEnglish(1)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(2) = TempfxBulletList.ItemTimeEnglish(2)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(3) = TempfxBulletList.ItemTimeEnglish(3)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(4) = TempfxBulletList.ItemTimeEnglish(4)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(5) = TempfxBulletList.ItemTimeEnglish(5)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(6) = TempfxBulletList.ItemTimeEnglish(6)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(7) = TempfxBulletList.ItemTimeEnglish(7)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(8) = TempfxBulletList.ItemTimeEnglish(8)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(9) = TempfxBulletList.ItemTimeEnglish(9)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeEnglish(10) = TempfxBulletList.ItemTimeEnglish(10)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(1) = TempfxBulletList.ItemIndentSpanish(1)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(2) = TempfxBulletList.ItemIndentSpanish(2)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(3) = TempfxBulletList.ItemIndentSpanish(3)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(4) = TempfxBulletList.ItemIndentSpanish(4)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(5) = TempfxBulletList.ItemIndentSpanish(5)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(6) = TempfxBulletList.ItemIndentSpanish(6)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(7) = TempfxBulletList.ItemIndentSpanish(7)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(8) = TempfxBulletList.ItemIndentSpanish(8)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(9) = TempfxBulletList.ItemIndentSpanish(9)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemIndentSpanish(10) = TempfxBulletList.ItemIndentSpanish(10)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(1) = TempfxBulletList.ItemTimeSpanish(1)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(2) = TempfxBulletList.ItemTimeSpanish(2)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(3) = TempfxBulletList.ItemTimeSpanish(3)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(4) = TempfxBulletList.ItemTimeSpanish(4)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(5) = TempfxBulletList.ItemTimeSpanish(5)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(6) = TempfxBulletList.ItemTimeSpanish(6)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(7) = TempfxBulletList.ItemTimeSpanish(7)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(8) = TempfxBulletList.ItemTimeSpanish(8)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(9) = TempfxBulletList.ItemTimeSpanish(9)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).ItemTimeSpanish(10) = TempfxBulletList.ItemTimeSpanish(10)
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).AudioEnglishTitle = TempfxBulletList.AudioEnglishTitle
                                                    mLocalizedCourse.fxBulletLists(LCBulletListsCounter).AudioSpanishTitle = TempfxBulletList.AudioSpanishTitle
                                                Else
                                                    ' Printed for each bullet-list node whose Id has no
                                                    ' entry in colList. The export of this course
                                                    ' continues.
                                                    Console.WriteLine("fxBulletList " + CStr(rsNode("Id")) + " has a node but no data.")
                                                End If
                                            Case "Example"
                                                If HasGroup = True Then
                                                    If CInt(rsNode("Depth")) <= CurrentGroupDepth Then
                                                        HasGroup = False
                                                        CurrentGroupDepth = 0
                                                        CurrentGroupParent = 0
                                                    End If
                                                End If
                                                ' Examples have their own counter and array,
                                                ' numbered from 1 in node order.
                                                LCExamplesCounter = LCExamplesCounter + 1
                                                ReDim Preserve mLocalizedCourse.Examples(LCExamplesCounter)
                                                mLocalizedCourse.Examples(LCExamplesCounter) = New Serializer.Example8x

                                                ' Example content is read as a Block8x, so the Id
                                                ' must have been loaded from P_Block.
                                                TempBlock = colList.Item("k" & CStr(rsNode("Id")))
                                                mLocalizedCourse.Examples(LCExamplesCounter).Ordinal = rsNode("Ordinal")
                                                mLocalizedCourse.Examples(LCExamplesCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                mLocalizedCourse.Examples(LCExamplesCounter).NodeId = CInt(rsNode("Id"))
                                                mLocalizedCourse.Examples(LCExamplesCounter).EnglishContent = TempBlock.EnglishContent
                                                mLocalizedCourse.Examples(LCExamplesCounter).SpanishContent = TempBlock.SpanishContent
                                            Case "Flash Movie"
                                                If HasGroup = True Then
                                                    If CInt(rsNode("Depth")) <= CurrentGroupDepth Then
                                                        HasGroup = False
                                                        CurrentGroupDepth = 0
                                                        CurrentGroupParent = 0
                                                    End If
                                                End If
                                                ' Movies have their own counter and array, numbered
                                                ' from 1 in node order.
                                                LCFlashMoviesCounter = LCFlashMoviesCounter + 1
                                                ReDim Preserve mLocalizedCourse.FlashMovies(LCFlashMoviesCounter)
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter) = New Serializer.FlashMovie8x

                                                ' The node Id must map to a FlashMovie8x entry
                                                ' loaded from P_FlashMovie, or the fetch throws.
                                                TempFlash = colList.Item("k" & CStr(rsNode("Id")))
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).Version = TempFlash.Version
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).Ordinal = rsNode("Ordinal")
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).TopicId = intTopicIndex(CInt(rsNode("Depth")) - 1)
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).NodeId = CInt(rsNode("Id"))
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).SWFEnglishTitle = TempFlash.SWFEnglishTitle
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).SWFEnglishDescription = TempFlash.SWFEnglishDescription
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).SWFSpanishDescription = TempFlash.SWFSpanishDescription
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).SWFSpanishTitle = TempFlash.SWFSpanishTitle
                                                ' IsChapterSummary is False here whenever the loader
                                                ' could not read its column.
                                                mLocalizedCourse.FlashMovies(LCFlashMoviesCounter).IsChapterSummary = TempFlash.IsChapterSummary
                                        End Select
                                    Loop
                                End Using
                            End Using
                        End Using

                        ' This connection is opened after the node connection has been disposed.
                        ' Graphics are read last of all the queries for the course.
                        Using CN3 As New SqlClient.SqlConnection("Trusted_Connection=yes;Database=" & Database & ";Server=" & Server)
                            CN3.Open()
                            ' Graphics are attached after the node pass, one entry per P_Graphic
                            ' row of this course, independent of any node.
                            Using cmdComm3 = New SqlCommand("SELECT Id, GraphicData, GraphicType FROM P_Graphic WHERE ParentLocalizedCourseId = " & LCId, CN3)
                                Using rsGraphics As SqlDataReader = cmdComm3.ExecuteReader
                                    Do While rsGraphics.Read
                                        ' Reset with the other counters before the node pass, so
                                        ' each course's Graphics start at slot 1.
                                        LCGraphicsCounter = LCGraphicsCounter + 1
                                        ReDim Preserve mLocalizedCourse.Graphics(LCGraphicsCounter)
                                        mLocalizedCourse.Graphics(LCGraphicsCounter) = New Serializer.Graphic8x
                                        ' GraphicId is the row Id, the same number that names the
                                        ' file <Id>.png below, so an entry leads to its image
                                        ' file.
                                        mLocalizedCourse.Graphics(LCGraphicsCounter).GraphicId = rsGraphics("Id")
                                        ' GraphicType is stored as read from the row, even when
                                        ' the file written below is re-encoded to PNG.
                                        mLocalizedCourse.Graphics(LCGraphicsCounter).GraphicType = rsGraphics("GraphicType")
                                        Dim strGraphicType As String = rsGraphics("GraphicType")
                                        Dim strExtension As String = ""
                                        ' The file is always named <Id>.png, and only the
                                        ' conversion depends on the type. Bytes of type
                                        ' "image/x-png" are copied as they are. Any other type is
                                        ' decoded with System.Drawing and re-encoded as PNG. For
                                        ' example, Id 17 of type image/bmp is saved as 17.png in
                                        ' PNG format.
                                        Dim strFileName As String = CStr(rsGraphics("Id")) + ".png"
                                        ' The match is on the exact string. A type of "image/png"
                                        ' takes the other branch and is decoded and re-encoded,
                                        ' which still produces a PNG file.
                                        If strGraphicType = "image/x-png" Then
                                            strExtension = ".png"
                                        Else
                                            ' strExtension only selects the branch below. ".bmp"
                                            ' never appears in a file name, because strFileName is
                                            ' already fixed as <Id>.png.
                                            strExtension = ".bmp"
                                        End If
                                        ' Images are keyed by Id alone. A file already written for
                                        ' another localized course in this run is kept and not
                                        ' rewritten.
                                        If Not System.IO.File.Exists(Path & "/Images/" & strFileName) Then
                                            Dim bteGraphic As Byte()
                                            bteGraphic = rsGraphics("GraphicData")
                                            ' The MemoryStream wraps the byte array. It must stay
                                            ' open while the Bitmap built from it is in use, and
                                            ' it is not closed before the Using block ends.
                                            Dim s As New System.IO.MemoryStream(bteGraphic)
                                            Dim raw As System.IO.FileStream
                                            ' The file is created before decoding or copying. When
                                            ' either step fails, the message is printed and the
                                            ' created file stays in place.
                                            raw = New System.IO.FileStream(Path & "/Images/" & strFileName, System.IO.FileMode.Create)
                                            If strExtension <> ".png" Then
                                                Try
                                                    ' Bitmap decodes any format that System.Drawing
                                                    ' supports. Data it cannot decode throws, and the
                                                    ' Catch below reports it.
                                                    Using bp As Bitmap = New Bitmap(s)
                                                        Dim imageFormat As System.Drawing.Imaging.ImageFormat
                                                        imageFormat = System.Drawing.Imaging.ImageFormat.Png

                                                        ' Encodes the decoded image as PNG directly into the
                                                        ' open file stream.
                                                        bp.Save(raw, imageFormat)
                                                    End Using
                                                Catch ex As Exception
                                                    ' The blank line keeps the failure message apart
                                                    ' from the progress output.
                                                    Console.WriteLine()
                                                    Console.WriteLine("Image " + strFileName + " failed to import to the destination folder.")
                                                End Try
                                            Else
                                                Try
                                                    ' PNG bytes are written unchanged.
                                                    raw.Write(bteGraphic, 0, bteGraphic.Length)
                                                Catch ex As Exception
                                                    Console.WriteLine()
                                                    Console.WriteLine("Image " + strFileName + " failed to import to the destination folder.")
                                                End Try
                                            End If

                                            ' Closing comes after both branches, so the file is
                                            ' released whether or not the write succeeded.
                                            raw.Close()
                                            raw = Nothing
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using

                        ' Written last, after content, audio and images. Its existence is what the
                        ' check above uses to skip this localized course later in the run.
                        mFile = New System.IO.FileStream(Path & "/LC" & CStr(LC8XId) & ".8X", System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
                        ' The whole course object, with every array filled above, goes into one
                        ' file.
                        formatter.Serialize(mFile, mLocalizedCourse)
                        ' Closing releases the file. From here on File.Exists is True for this
                        ' name, for the rest of the run.
                        mFile.Close()
                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Splits a comma-separated list of codes, where single quotes protect commas and spaces. Quote
    ''' characters are not kept, and a doubled quote inside quotes stands for one quote. Items are
    ''' trimmed, and empty items are kept. For example, "A1, 'B,2', 'O''Neil'" gives A1, B,2 and
    ''' O'Neil. Empty or whitespace-only input gives an empty list.
    ''' </summary>
    Private Shared Function SplitCodeList(ByVal List As String) As System.Collections.Generic.List(Of String)
        Dim Items As New System.Collections.Generic.List(Of String)
        ' IsNullOrWhiteSpace also covers Nothing, so Nothing, "" and "  " all give an empty list.
        ' Input such as " , " is not whitespace-only and gives two empty items.
        If String.IsNullOrWhiteSpace(List) Then Return Items
        Dim Current As New System.Text.StringBuilder
        Dim InQuotes As Boolean = False
        ' An index loop is used because the doubled-quote case must step past two characters at
        ' once.
        Dim i As Integer = 0
        ' Worked example for "'O''Neil'": the first quote opens quoting and O is appended. The
        ' pair '' appends one quote and skips its second half. Neil is then appended, and the last
        ' quote closes quoting. The final Add gives O'Neil.
        Do While i < List.Length
            Dim c As Char = List.Chars(i)
            If c = "'"c Then
                ' Inside quotes, two quotes in a row add one literal quote. The extra index step
                ' skips the second quote.
                If InQuotes AndAlso i + 1 < List.Length AndAlso List.Chars(i + 1) = "'"c Then
                    Current.Append("'"c)
                    i += 1
                Else
                    ' Any other quote toggles quoting and is dropped. An unclosed quote keeps the
                    ' rest of the string in one item.
                    InQuotes = Not InQuotes
                End If
            ElseIf c = ","c AndAlso Not InQuotes Then
                ' Only a comma outside quotes ends an item. The trim applies to the whole item,
                ' quoted part included, so "' A '" gives A. "A,,B" gives A, an empty item, and B.
                Items.Add(Current.ToString().Trim())
                ' The builder is cleared and reused for the next item.
                Current.Clear()
            Else
                ' Every other character goes in as it is, spaces inside an item included. "A B, C"
                ' gives "A B" and C.
                Current.Append(c)
            End If
            i += 1
        Loop
        ' The last item is always added, so a trailing comma yields a final empty code.
        Items.Add(Current.ToString().Trim())
        Return Items
    End Function

    ''' <summary>
    ''' Makes sure the output subfolders exist, then deletes every file directly inside the two MP3
    ''' folders and the Images folder. GetFiles does not recurse. Returns False if folder creation,
    ''' any listing or any delete fails. Files deleted before the failure stay deleted.
    ''' </summary>
    Protected Function CheckFiles(ByVal Path As String) As Boolean
        ' Stays False unless every step below completes.
        Dim Result As Boolean = False
        Dim EnglishMP3Folder As String = Path & "/EnglishContent/MP3/"
        Dim SpanishMP3Folder As String = Path & "/SpanishContent/MP3/"
        Dim ImageFolder As String = Path & "/Images/"
        ' The folders are created first, because Directory.GetFiles throws for a folder that does
        ' not exist.
        If CheckDirectories(Path) Then
            Try
                Dim EnglishMP3s() As String = Nothing
                Dim SpanishMP3s() As String = Nothing
                Dim Images() As String = Nothing

                ' GetFiles returns the full path of each file directly in the folder, so each
                ' entry can be passed straight to File.Delete.
                EnglishMP3s = System.IO.Directory.GetFiles(EnglishMP3Folder)
                SpanishMP3s = System.IO.Directory.GetFiles(SpanishMP3Folder)
                ' All three listings are taken before any delete, so a failed listing stops the
                ' method before anything is deleted.
                Images = System.IO.Directory.GetFiles(ImageFolder)
                If EnglishMP3s.Length > 0 Then
                    Dim CurrentFile As String = ""
                    For Each CurrentFile In EnglishMP3s
                        System.IO.File.Delete(CurrentFile.Trim)
                    Next
                End If
                If SpanishMP3s.Length > 0 Then
                    Dim CurrentFile As String = ""
                    For Each CurrentFile In SpanishMP3s
                        System.IO.File.Delete(CurrentFile.Trim)
                    Next
                End If
                If Images.Length > 0 Then
                    Dim CurrentFile As String = ""
                    For Each CurrentFile In Images
                        System.IO.File.Delete(CurrentFile.Trim)
                    Next
                End If
                ' Reached only when all three folders were listed and every listed file was
                ' deleted.
                Result = True
            Catch
                ' The exception itself is discarded. Only the Boolean reaches Compile8x, which
                ' prints a message and continues.
                Result = False
            End Try
        Else
            Result = False
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Creates the five folders the export writes into. CreateDirectory also creates missing
    ''' parents, so Path itself is created here when it does not exist. Any exception gives False.
    ''' </summary>
    Protected Function CheckDirectories(ByVal Path As String) As Boolean
        Try
            ' Each folder is created only when it is missing, so a second call with the same Path
            ' changes nothing and still returns True.
            If Not System.IO.Directory.Exists(Path & "/EnglishContent") Then System.IO.Directory.CreateDirectory(Path & "/EnglishContent")
            ' The MP3 folder is created after its parent. CreateDirectory would also create the
            ' parent on its own.
            If Not System.IO.Directory.Exists(Path & "/EnglishContent/MP3") Then System.IO.Directory.CreateDirectory(Path & "/EnglishContent/MP3")
            If Not System.IO.Directory.Exists(Path & "/SpanishContent") Then System.IO.Directory.CreateDirectory(Path & "/SpanishContent")
            If Not System.IO.Directory.Exists(Path & "/SpanishContent/MP3") Then System.IO.Directory.CreateDirectory(Path & "/SpanishContent/MP3")
            If Not System.IO.Directory.Exists(Path & "/Images") Then System.IO.Directory.CreateDirectory(Path & "/Images")
            ' True means all five folders exist when the method returns.
            Return True
        Catch
            ' The exception is discarded, and the caller sees only False.
            Return False
        End Try
    End Function

End Class
