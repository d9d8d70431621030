Imports System.Windows.Forms
Imports Xunit

''' <summary>Loads and saves between the terminal and the ERP's server (DataLink).</summary>
<Collection("Program")>
Public Class DataLinkTest
    Private ReadOnly P As Program

    ''' <summary>
    ''' No screen key is pressed, so each test starts on the menu.
    ''' </summary>
    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
    End Sub

    Private ReadOnly Property Menu As MainControl
        Get
            Return CType(P.Screen, MainControl)
        End Get
    End Property

    ''' <summary>
    ''' A row added on the server appears after button I, both in memory and in the local database.
    ''' </summary>
    <Fact>
    Public Sub TheMenuButtonIReloadsFromTheServer()
        P.Server("INSERT INTO SPLocStock(ARTICLE, PALETTE, LOC, QTE_UN_STOCK) VALUES('ART0005', '10000009', 'A01-005', 2)")
        Assert.Empty(P.Tap(Menu.Button1))
        Assert.Single(P.Rows("SPLocStockTb", "PALETTE='10000009'"))
        Assert.Equal(1L, P.Local("SELECT COUNT(*) FROM SPLocStockTb WHERE PALETTE='10000009'"))
    End Sub

    <Fact>
    Public Sub AMoveMadeWhileTheServerIsStoppedGoesOnceAtTheNextSave()
        P.StopServer()
        Try
            Assert.StartsWith("LA CONNECTION EST FERMEE !", Assert.Single(P.Tap(Menu.Button1)))
            Assert.Equal(10L, P.Local("SELECT COUNT(*) FROM SPLocStockTb"))
            P.Key(Keys.F6)
            P.Read("10000001", "3")
            Assert.Equal(1L, P.Local("SELECT COUNT(*) FROM SPLocStockTb WHERE PALETTE='10000001' AND ISNEW=1 AND ISRETOUR=1"))
        Finally
            P.StartServer()
        End Try
        Program.WaitFor(Function() General.Ds.OpenConnection)
        ' Terminer (CONSOMMATION) sends it; a restart then loads the local database, and "I" saves again.
        P.Key(Keys.Escape)
        P.Key(Keys.F3)
        P.Read("GC2600000001")
        P.Tap(CType(P.Screen, Consom).BtnTerm)
        ' Waits up to 10 seconds for every local ISNEW row to be sent.
        Program.WaitFor(Function() CLng(P.Local("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1")) = 0, 10)
        P.Key(Keys.Escape)
        P.Drive(Sub() General.Ds.LoadData(True, False), False, {})
        P.Tap(Menu.Button1)
        Assert.Equal(1L, P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE PALETTE='10000001' AND ISRETOUR=1 AND QTE_UN_STOCK=3 AND TERMINAL='" & General.Ds.Ip & "'"))
    End Sub

    ''' <summary>
    ''' RefreshStock returns True and takes the server's 9 when nothing is pending. A pending ISNEW
    ''' row for the container makes it return False.
    ''' </summary>
    <Fact>
    Public Sub RefreshingAContainerWaitsForItsMovesToBeProcessed()
        P.Server("UPDATE SPLocStock SET QTE_UN_STOCK=9 WHERE PALETTE='10000001'")
        Assert.True(General.Ds.RefreshStock("10000001", "PALETTE"))
        Assert.Equal(9D, CDec(P.Rows("SPLocStockTb", "PALETTE='10000001'")(0)("QTE_UN_STOCK")))
        P.Server("INSERT INTO SPLocStockTb(ARTICLE, PALETTE, LOC, QTE_UN_STOCK, ISNEW) VALUES('ART0001', '10000001', 'A01-001', -1, 1)")
        Assert.False(General.Ds.RefreshStock("10000001", "PALETTE"))
    End Sub

    ''' <summary>
    ''' In INVENTAIRE at B02-001, 9 for 10000003 is kept. The count of -1 for 10000005 is refused,
    ''' with the server's message as the second dialog, and it leaves memory and the grid; the
    ''' server holds only the first line.
    ''' </summary>
    <Fact>
    Public Sub ALineTheServerRefusesIsShownAndDropped()
        P.Key(Keys.F7)
        P.Read("B02-001")
        P.Read("10000003", "9")
        Dim Seen As List(Of String) = P.Read("10000005", "-1")
        Assert.Equal(2, Seen.Count)
        Assert.StartsWith("INVENTAIRE STOCK NEGATIF", Seen(1))
        Assert.Empty(P.Rows("SPINVENTDET", "PALETTE='10000005'"))
        Assert.Equal(1L, P.Local("SELECT COUNT(*) FROM SPINVENTDET WHERE PALETTE='10000003'"))
        Assert.Equal({"10000003"}, CType(CType(P.Screen, Inventaire).DG.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(R) CStr(R("PALETTE"))))
        Assert.Equal(1L, P.Server("SELECT COUNT(*) FROM SPINVENTDET"))
    End Sub
End Class
