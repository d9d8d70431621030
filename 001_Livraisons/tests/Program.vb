Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports Xunit

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of Program)
End Class

''' <summary>
''' The program as its users start it: Main.Main on a UI thread of its own, reads typed on the
''' scanner stand-in's input, and the SQL Server stand-in on a free port given through the setting.
''' Each read, key or tap answers the dialogs it opens in turn, as a user does, by their buttons.
''' </summary>
Public Class Program
    Implements IDisposable

    Public Shared ReadOnly Scanner As New ScannerInput
    Public ReadOnly ServerFile As String = Path.Combine(Path.GetTempPath, "IXRERA-tests.db")
    Private _Port As Integer
    Private _Server As Process

    Public Sub New()
        File.Delete(ServerFile)
        StartServer()
        Dim Config As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        File.WriteAllText(Config, Regex.Replace(File.ReadAllText(Config), "Data Source=127\.0\.0\.1(,\d+)?;", "Data Source=127.0.0.1," & _Port & ";"))
        System.Configuration.ConfigurationManager.RefreshSection("connectionStrings")
        If File.Exists("\BACKUP\LivraisonDatabase.sdf") Then File.Delete("\BACKUP\LivraisonDatabase.sdf")
        Console.SetIn(Scanner)
        Dim Ui As New Thread(AddressOf Livraisons.Main.Main)
        Ui.SetApartmentState(ApartmentState.STA)
        Ui.IsBackground = True
        Ui.Start()
        WaitFor(Function() General.Ds IsNot Nothing AndAlso General._Main.IsHandleCreated AndAlso General._Main.Scan IsNot Nothing)
        WaitFor(Function() Not General.Ds.Loading AndAlso General.Ds.Tables("SPLocStockTb").Table.Rows.Count > 0)
    End Sub

    Public Sub StartServer()
        _Server = Process.Start(New ProcessStartInfo("mono", "SqlServer.exe " & _Port & " """ & ServerFile & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _Port = CInt(_Server.StandardOutput.ReadLine.Split(":"c).Last)
    End Sub

    Public Sub StopServer()
        _Server.Kill()
        _Server.WaitForExit()
    End Sub

    ''' <summary>
    ''' The sample data again on the server (unless SampleData is False), reloaded by the program;
    ''' the menu shown.
    ''' </summary>
    Public Sub Reset(Optional ByVal SampleData As Boolean = True)
        Key(Keys.Escape)
        If SampleData Then ResetServer()
        Drive(Sub() General.Ds.LoadData(False, True), False, {})
    End Sub

    Private Sub ResetServer()
        Using Con As New SqliteConnection("Data Source=" & ServerFile)
            Con.Open()
            Dim Tables As New List(Of String)
            Using Cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type='table'", Con)
                Using Rd As SqliteDataReader = Cmd.ExecuteReader
                    Do While Rd.Read
                        Tables.Add(Rd.GetString(0))
                    Loop
                End Using
            End Using
            Dim Sql As String = String.Join(vbLf, Tables.Select(Function(T) "DELETE FROM " & T & ";")) & vbLf &
                String.Join(vbLf, File.ReadAllLines("IXRERA.sql").Where(Function(L) L.StartsWith("INSERT")))
            Using Cmd As New SqliteCommand(Sql, Con)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A read, as the scanner's queue hands it to Main.TreatScan.</summary>
    Public Function Read(ByVal Code As String, ParamArray Answers As String()) As List(Of String)
        Return Drive(Sub() General._Main.TreatScan(Code), True, Answers)
    End Function

    ''' <summary>
    ''' A key pressed on the terminal: a key-down message for the focused control, preprocessed
    ''' and then dispatched as the message loop does.
    ''' </summary>
    Public Function Key(ByVal Code As Keys, ParamArray Answers As String()) As List(Of String)
        Return Drive(Sub() Press(General._Main, Code), True, Answers)
    End Function

    Private Shared Sub Press(ByVal Window As Form, ByVal Code As Keys)
        Dim Target As Control = Focused(Window)
        Dim Msg As System.Windows.Forms.Message = System.Windows.Forms.Message.Create(Target.Handle, &H100, New IntPtr(Code), IntPtr.Zero)
        If Not Target.PreProcessMessage(Msg) Then
            GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Target, {Msg})
        End If
    End Sub

    ''' <summary>The focused control under Parent, or Parent itself.</summary>
    Private Shared Function Focused(ByVal Parent As Control) As Control
        For Each Child As Control In Parent.Controls
            If Child.Focused Then Return Child
            Dim Inner As Control = Focused(Child)
            If Inner IsNot Child Then Return Inner
        Next
        Return Parent
    End Function

    Public Function Tap(ByVal Target As Button, ParamArray Answers As String()) As List(Of String)
        Return Drive(Sub() Target.PerformClick(), True, Answers)
    End Function

    ''' <summary>The screen shown in the main panel.</summary>
    Public ReadOnly Property Screen As Control
        Get
            Return CType(General._Main.Invoke(Function() General._Main.PnlMain.Controls(0)), Control)
        End Get
    End Property

    ''' <summary>
    ''' Runs Action (on the UI thread, or on a thread of its own as the program's threads do) and
    ''' answers each dialog it opens with the next answer: OK, Yes or No (its buttons) or Enter or
    ''' Escape (keys) for a message (OK by default), a text or Cancel for an input (Cancel by
    ''' default). Returns the dialogs' texts.
    ''' </summary>
    Public Function Drive(ByVal Action As Action, ByVal OnUi As Boolean, ByVal Answers As String()) As List(Of String)
        Dim Seen As New List(Of String)
        Dim Done As Boolean = False
        Dim Failure As Exception = Nothing
        Dim Work As New MethodInvoker(Sub()
                                          Try
                                              Action()
                                          Catch ex As Exception
                                              Failure = ex
                                          End Try
                                          Done = True
                                      End Sub)
        If OnUi Then General._Main.BeginInvoke(Work) Else Call New Thread(Sub() Work()).Start()
        Dim Index As Integer = 0
        Dim Deadline As Date = Now.AddSeconds(90)
        Do Until Done
            If Now > Deadline Then Throw New TimeoutException("no end; dialogs: " & String.Join(" / ", Seen))
            Dim Box As Mess = General.Messa
            Dim Inp As Input = General.Inpt
            If Box IsNot Nothing AndAlso CBool(General._Main.Invoke(Function() Box.Visible)) Then
                Dim Answer As String = If(Index < Answers.Length, Answers(Index), "OK")
                Index += 1
                General._Main.Invoke(Sub()
                                         Seen.Add(Box.Label1.Text)
                                         If Answer = "Enter" Or Answer = "Escape" Then
                                             Press(Box, If(Answer = "Enter", Keys.Enter, Keys.Escape))
                                         ElseIf Answer = "No" Then
                                             Box.BtnNo.PerformClick()
                                         Else
                                             If Box.BtnOK.Visible Then Box.BtnOK.PerformClick() Else Box.BtnYes.PerformClick()
                                         End If
                                     End Sub)
                WaitFor(Function() General.Messa IsNot Box)
            ElseIf Inp IsNot Nothing AndAlso CBool(General._Main.Invoke(Function() Inp.Visible)) Then
                Dim Answer As String = If(Index < Answers.Length, Answers(Index), "Cancel")
                Index += 1
                General._Main.Invoke(Sub()
                                         Seen.Add(Inp.Label1.Text)
                                         If Answer = "Cancel" Then
                                             Inp.BtnNo.PerformClick()
                                         Else
                                             Inp.Result.Text = Answer
                                             Inp.BtnOK.PerformClick()
                                         End If
                                     End Sub)
                WaitFor(Function() General.Inpt IsNot Inp)
            End If
            Thread.Sleep(20)
        Loop
        If Failure IsNot Nothing Then Throw New Exception("failed in the program", Failure)
        Return Seen
    End Function

    Public Shared Sub WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 60)
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Deadline Then Throw New TimeoutException("condition not met in " & Seconds & " s")
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>The rows of one of the program's tables, as its screens see them.</summary>
    Public Function Rows(ByVal Table As String, ByVal Filter As String) As DataRow()
        Return CType(General._Main.Invoke(Function() General.Ds.Tables(Table).Table.Select(Filter)), DataRow())
    End Function

    ''' <summary>The first value of a query on the terminal's local database.</summary>
    Public Function Local(ByVal Sql As String) As Object
        Return Query("/BACKUP/LivraisonDatabase.sdf", Sql)
    End Function

    ''' <summary>The first value of a query on the SQL Server stand-in's data.</summary>
    Public Function Server(ByVal Sql As String) As Object
        Return Query(ServerFile, Sql)
    End Function

    Private Shared Function Query(ByVal File As String, ByVal Sql As String) As Object
        Using Con As New SqliteConnection("Data Source=" & File)
            Con.Open()
            Using Cmd As New SqliteCommand(Sql, Con)
                Return Cmd.ExecuteScalar
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _Server.HasExited Then StopServer()
    End Sub
End Class

''' <summary>Lines given to the scanner stand-in as if typed on standard input.</summary>
Public Class ScannerInput
    Inherits TextReader
    Private ReadOnly _Lines As New Concurrent.BlockingCollection(Of String)

    Public Sub Push(ByVal Line As String)
        _Lines.Add(Line)
    End Sub

    Public Overrides Function ReadLine() As String
        Return _Lines.Take
    End Function
End Class
