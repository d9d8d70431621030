Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>Reads from the scanner, manual entry, navigation, the quit question and the Flash button.</summary>
<Collection("Program")>
Public Class ScanAndKeysTest
    Private ReadOnly P As Program

    ''' <summary>
    ''' The screens start from the reset menu, with no key pressed.
    ''' </summary>
    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
    End Sub

    ''' <summary>The containers listed on LOCALISATION, newest first.</summary>
    Private Function Pending() As String()
        ' The grid belongs to the UI thread, so it is read through Invoke.
        Return CType(General._Main.Invoke(Function() CType(P.Screen, ChangeLoc).TBCHANGELOC.Rows.Cast(Of DataRow).Select(Function(R) CStr(R("PALETTE"))).ToArray), String())
    End Function

    <Fact>
    Public Sub AScannerReadAndAManualEntryReachTheScreen()
        P.Key(Keys.F1)
        ' Clearing the list first means Pending shows only this test's reads.
        General._Main.Invoke(Sub() CType(P.Screen, ChangeLoc).TBCHANGELOC.Clear())
        Program.Scanner.Push("10000001")
        ' The pushed read arrives off the test thread, so the check waits for it.
        Program.WaitFor(Function() Pending.Contains("10000001"))
        ' Right opens manual entry, which asks CODE BARRE ?. The typed container is then listed
        ' above the scanned one.
        Assert.Equal({"CODE BARRE ?"}, P.Key(Keys.Right, "10000002"))
        Assert.Equal({"10000002", "10000001"}, Pending)
    End Sub

    <Fact>
    Public Sub AScannerReadWhileAMessageShowsAnswersIt()
        P.Key(Keys.F1)
        General._Main.Invoke(Sub() CType(P.Screen, ChangeLoc).TBCHANGELOC.Clear())
        ' BeginInvoke returns at once, so the test thread is not held while the location scan
        ' leaves its message on screen.
        General._Main.BeginInvoke(New MethodInvoker(Sub() General._Main.TreatScan("A01-001")))
        ' Messa is checked on both threads because it can be cleared between the two checks.
        Program.WaitFor(Function() General.Messa IsNot Nothing AndAlso CBool(General._Main.Invoke(Function() General.Messa IsNot Nothing AndAlso General.Messa.Visible)))
        Program.Scanner.Push("10000001")
        ' The scanner read is used up answering the message, so only the later entry appears in
        ' Pending.
        Program.WaitFor(Function() General.Messa Is Nothing)
        P.Read("10000002")
        Assert.Equal({"10000002"}, Pending)
    End Sub

    <Fact>
    Public Sub FunctionKeysOpenTheScreensAndEscapeComesBack()
        Dim Screens As Type() = {GetType(ChangeLoc), GetType(Alim), GetType(Consom), GetType(ConsDirecte), GetType(Fus), GetType(Retour), GetType(Inventaire), GetType(Asso)}
        For i As Integer = 0 To 7
            ' The key codes F1 to F8 follow each other, so F1 + i gives the i-th function key and
            ' its screen in the array order.
            P.Key(Keys.F1 + i)
            Assert.IsType(Screens(i), P.Screen)
            P.Key(Keys.Escape)
            Assert.IsType(Of MainControl)(P.Screen)
        Next
    End Sub

    <Fact>
    Public Sub TheQuitQuestionAnsweredNoKeepsTheProgramAndItsScanner()
        Dim Question As String = "Etes vous certain(e) de vouloir quitter l'application ? "
        ' Each way of declining (No on the button, Escape, and Ctrl+F4 then No) shows the same
        ' question once.
        Assert.Equal({Question}, P.Tap(CType(P.Screen, MainControl).BtnSortie, "No"))
        Assert.Equal({Question}, P.Tap(CType(P.Screen, MainControl).BtnSortie, "Escape"))
        Assert.Equal({Question}, P.Key(Keys.Control Or Keys.F4, "No"))
        Assert.True(CBool(General._Main.Invoke(Function() General._Main.Visible)))
        P.Key(Keys.F1)
        General._Main.Invoke(Sub() CType(P.Screen, ChangeLoc).TBCHANGELOC.Clear())
        ' The scanner must still deliver reads after the declined quits.
        Program.Scanner.Push("10000001")
        Program.WaitFor(Function() Pending.Contains("10000001"), 10)
    End Sub

    <Fact>
    Public Sub TheFlashButtonStartsTheFlashUtilityWithItsImage()
        ' The old log is deleted so that the wait below only succeeds on this run's report.
        File.Copy("EFlash.exe", "\EFlash.exe", True)
        File.Delete("EFlash.log")
        ' OnClick is protected, so it is reached by reflection and called on the UI thread, as a
        ' tap would be.
        Dim OnClick = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        General._Main.Invoke(Sub() OnClick.Invoke(CType(P.Screen, MainControl).Button2, {EventArgs.Empty}))
        Program.WaitFor(Function() File.Exists("EFlash.log"))
        ' The utility logs its arguments, so the image name must be among them.
        Assert.Contains("Autoflash.img", File.ReadAllText("EFlash.log"))
    End Sub
End Class
