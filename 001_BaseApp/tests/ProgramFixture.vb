Imports System.IO
Imports System.Threading

''' <summary>
''' The program reads DataBase.ini and keeps table_data beside its executable, which under the test
''' runner is the test host: both are put there, on a database of the tests' own, and removed after.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Friend Shared ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly ini As String = Path.Combine(Application.StartupPath, "DataBase.ini")
    Private ReadOnly tableData As String = Path.Combine(Application.StartupPath, "table_data")

    Public Sub New()
        File.Delete(Path.Combine(Here, "test.db"))
        File.WriteAllText(ini, File.ReadAllText(Path.Combine(Here, "DataBase.ini")).Replace("BaseApp.db", Path.Combine(Here, "test.db")))
        Directory.CreateDirectory(tableData)
        ChDir(Here)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(ini)
        Directory.Delete(tableData, True)
    End Sub

    ''' <summary>
    ''' Starts the terminal stand-in.
    ''' </summary>
    Friend Shared Function StartTerminal(ByVal ParamArray args() As String) As Process
        Dim psi As New ProcessStartInfo(Path.Combine(Here, "terminal"), "-t 10 """ & String.Join(""" """, args) & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' What the terminal printed, once it ends; the window's messages are pumped meanwhile.
    ''' </summary>
    Friend Shared Function Output(ByVal p As Process) As String
        Dim text As Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
        While Not p.HasExited
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        p.Dispose()
        Return text.Result
    End Function

    Friend Shared Function Terminal(ByVal ParamArray args() As String) As String
        Return Output(StartTerminal(args))
    End Function

    ''' <summary>
    ''' Pumps the window's messages until the condition holds, for at most three seconds.
    ''' </summary>
    Friend Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition() AndAlso watch.ElapsedMilliseconds < 3000
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Answers the dialogs and message boxes that open next, in turn, as their user would: the first
    ''' gets setup, then each its result.
    ''' </summary>
    Friend Shared Sub Answer(ByVal setup As Action(Of Form), ByVal ParamArray results() As DialogResult)
        Dim answered As New ArrayList(Application.OpenForms)
        Dim n As Integer = 0
        Dim t As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.Modal AndAlso Not answered.Contains(f) Then
                                       answered.Add(f)
                                       If n = 0 AndAlso setup IsNot Nothing Then setup(f)
                                       f.DialogResult = results(n)
                                       n += 1
                                       If n = results.Length Then t.Stop()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
