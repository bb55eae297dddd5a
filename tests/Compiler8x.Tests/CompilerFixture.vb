Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes the sample database from src/Schema.sql and stubs/SampleData.sql, starts the SQL Server
''' stand-in on a free loopback port, and runs one compile through Module1.Main into Root/out,
''' which already holds files of an earlier run.
''' </summary>
Public Class CompilerFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "Compiler8x.Tests." & Guid.NewGuid().ToString("N"))
    Public ReadOnly Output As String = Path.Combine(Root, "out")
    Public ReadOnly Server As String
    Public ReadOnly ExitCode As Integer
    Public ReadOnly Printed As String
    Private ReadOnly StandIn As Process

    Public Sub New()
        Dim Here As String = AppDomain.CurrentDomain.BaseDirectory
        If Environment.GetEnvironmentVariable("NTLM_USER_FILE") Is Nothing Then Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(Here, "ntlm-users"))
        Directory.CreateDirectory(Path.Combine(Root, "data"))
        Run("sqlite3", """" & Path.Combine(Root, "data", "exammaker.db") & """ "".read '" & Path.Combine(Here, "Schema.sql") & "'"" "".read '" & Path.Combine(Here, "SampleData.sql") & "'""").WaitForExit()
        Run("sqlite3", """" & Path.Combine(Root, "data", "empty.db") & """ ""VACUUM""").WaitForExit()

        Dim Free As New TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
        Server = "127.0.0.1," & Port
        StandIn = Run("mono", """" & Path.Combine(Here, "SqlServer.exe") & """ " & Port & " """ & Path.Combine(Root, "data") & """")
        Dim Started As DateTime = DateTime.Now
        Do
            Try
                Using Probe As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When DateTime.Now < Started.AddSeconds(30)
                Threading.Thread.Sleep(100)
            End Try
        Loop

        For Each Stale As String In {"old.txt", "Images/9.png", "EnglishContent/MP3/9_1.mp3", "LC99.8X"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Output, Stale)))
            File.WriteAllText(Path.Combine(Output, Stale), "stale")
        Next
        ExitCode = Main({Output, "'030', '050'", "exammaker"}, Printed)
    End Sub

    ''' <summary>
    ''' Runs Module1.Main against the stand-in with the given Path, Products and Database.
    ''' </summary>
    Public Function Main(ByVal Arguments() As String, ByRef Text As String) As Integer
        Return Capture({Arguments(0), Arguments(1), Server, Arguments(2)}, Text)
    End Function

    ''' <summary>
    ''' Runs Module1.Main with the given arguments and returns its exit code and what it printed.
    ''' </summary>
    Public Shared Function Capture(ByVal Arguments() As String, ByRef Text As String) As Integer
        Dim Writer As New StringWriter
        Dim Before As TextWriter = System.Console.Out
        System.Console.SetOut(Writer)
        Try
            Return Module1.Main(Arguments)
        Finally
            System.Console.SetOut(Before)
            Text = Writer.ToString()
        End Try
    End Function

    Public Function Read(ByVal FileName As String) As Object
        Using Stream As New FileStream(Path.Combine(Output, FileName), FileMode.Open)
            Return New BinaryFormatter().Deserialize(Stream)
        End Using
    End Function

    Private Shared Function Run(ByVal Program As String, ByVal Arguments As String) As Process
        Return Process.Start(New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIn.Kill()
        StandIn.WaitForExit()
        Directory.Delete(Root, True)
    End Sub

End Class
