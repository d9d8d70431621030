Imports System.Windows.Forms
Imports Xunit

''' <summary>ALIM PROD-PICK (F2): bacs fed from containers, direct loads, out-of-stock.</summary>
<Collection("Program")>
Public Class AlimTest
    Private ReadOnly P As Program

    ''' <summary>
    ''' xUnit hands each test the one Program of the collection. Reset reloads the sample data and
    ''' shows the menu, then F2 opens the screen, so each test starts on a fresh Alim screen.
    ''' </summary>
    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
        P.Key(Keys.F2)
    End Sub

    ''' <summary>
    ''' Counts the moves that reached the server, that is, rows with ISNEW=1 in its SPLocStockTb.
    ''' Filter is added after AND, so it must be a whole condition.
    ''' </summary>
    Private Function Moves(ByVal Filter As String) As Long
        Return CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND " & Filter))
    End Function

    ''' <summary>
    ''' Bac 0012 holds 20, so answering 18 sends a -2 correction. The whole container 10000002 (5)
    ''' then goes into the bac at A01-001, with TERM=1 on the container's move.
    ''' </summary>
    <Fact>
    Public Sub ABacCountedThenFedWithAWholeContainer()
        Assert.IsType(Of Alim)(P.Screen)
        Assert.Equal({"QUANTITE RESTANTE DANS LE BAC ?"}, P.Read("0012", "18"))
        Assert.Equal({"CONSOMMER TOUTE LA QUANTITE 5 ?", "CONFIRMEZ VOUS CONSOMMER TOUTE LA QUANTITE 5 ?"}, P.Read("10000002", "Yes", "Yes"))
        Program.WaitFor(Function() Moves("PALETTE='0012' AND QTE_UN_STOCK=-2") = 1 AndAlso Moves("PALETTE='0012' AND LOC='A01-001' AND QTE_UN_STOCK=5") = 1 AndAlso Moves("PALETTE='10000002' AND QTE_UN_STOCK=-5 AND TERM=1") = 1)
        ' The bac stays not out of stock, and the wait ends only when the local SPQUERY queue is
        ' empty.
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPBACSTOCK WHERE CB=12 AND RUPTURE=0")) = 1 AndAlso CLng(P.Local("SELECT COUNT(*) FROM SPQUERY")) = 0)
        ' A container consumed whole no longer has a loaded stock row.
        Assert.Empty(P.Rows("SPLocStockTb", "PALETTE='10000002' AND ISNEW=0"))
    End Sub

    ''' <summary>
    ''' Answering No, then 4, then "not empty" leaves 6 of 10 and sends TERM=0. Asking 7 out of 5
    ''' raises the "continue?" question, and Yes sends -7 with TERM=1.
    ''' </summary>
    <Fact>
    Public Sub PartOfAContainerAndMoreThanItsStock()
        P.Read("0012", "20")
        Assert.Equal({"CONSOMMER TOUTE LA QUANTITE 10 ?", "QUANTITE ?", "LE CONTENANT EST-IL VIDE ?"}, P.Read("10000001", "No", "4", "No"))
        Assert.Equal(6D, CDec(P.Rows("SPLocStockTb", "PALETTE='10000001' AND ISNEW=0")(0)("QTE_UN_STOCK")))
        P.Read("0012", "24")
        Assert.Equal({"CONSOMMER TOUTE LA QUANTITE 5 ?", "QUANTITE ?", "LA QUANTITE EST SUPERIEURE A CELLE EN STOCK !" & vbCrLf & "CONTINUER ?"}, P.Read("10000002", "No", "7", "Yes"))
        Program.WaitFor(Function() Moves("PALETTE='10000001' AND QTE_UN_STOCK=-4 AND TERM=0") = 1 AndAlso Moves("PALETTE='10000002' AND QTE_UN_STOCK=-7 AND TERM=1") = 1)
    End Sub

    ''' <summary>
    ''' Scanning V0001 after the bac sends the container's quantity to VITRAGE at V0001 under the
    ''' container's article. The bac, counted at its 20, gets no move.
    ''' </summary>
    <Fact>
    Public Sub ABacThenAVLocationBookTheContainerAtTheVLocation()
        P.Read("0012", "20")
        P.Read("V0001")
        Assert.Equal({"CONSOMMER TOUTE LA QUANTITE 5 ?", "CONFIRMEZ VOUS CONSOMMER TOUTE LA QUANTITE 5 ?"}, P.Read("10000002", "Yes", "Yes"))
        Program.WaitFor(Function() Moves("PALETTE='VITRAGE' AND LOC='V0001' AND ARTICLE='ART0001' AND QTE_UN_STOCK=5") = 1 AndAlso Moves("PALETTE='10000002' AND QTE_UN_STOCK=-5 AND TERM=1") = 1)
        Assert.Equal(0L, Moves("PALETTE='0012'"))
        Assert.Empty(P.Rows("SPLocStockTb", "PALETTE='10000002' AND ISNEW=0"))
    End Sub

    ''' <summary>
    ''' A stock of 2.5 set on the server is consumed whole as -2.5, not rounded.
    ''' </summary>
    <Fact>
    Public Sub AWholeContainerWithAFractionalQuantity()
        P.Server("UPDATE SPLocStock SET QTE_UN_STOCK=2.5 WHERE PALETTE='10000002'")
        P.Read("0012", "20")
        P.Read("10000002", "Yes", "Yes")
        Program.WaitFor(Function() Moves("PALETTE='10000002' AND QTE_UN_STOCK=-2.5 AND TERM=1") = 1)
    End Sub

    ''' <summary>
    ''' A direct bac and a direct V-location skip the container: 3 go to bac 0013 at P01-001, and 5
    ''' of ART0002 go to VITRAGE at V0001.
    ''' </summary>
    <Fact>
    Public Sub ADirectBacAndAVLocationAreLoadedDirectly()
        Assert.Equal({"CHARGER LE BAC EN DIRECT ?", "QUANTITE ?"}, P.Read("0013", "Yes", "3"))
        P.Read("V0001")
        Assert.Equal({"CHARGER LA LOCALISATION VITRAGE EN DIRECT ?", "QUANTITE ?"}, P.Read("ART0002", "Yes", "5"))
        Program.WaitFor(Function() Moves("PALETTE='0013' AND LOC='P01-001' AND QTE_UN_STOCK=3") = 1 AndAlso Moves("PALETTE='VITRAGE' AND LOC='V0001' AND ARTICLE='ART0002' AND QTE_UN_STOCK=5") = 1)
    End Sub

    ''' <summary>
    ''' X12 is not accepted as a series code, so the question comes again. L260003 is kept as
    ''' REF_INTERNE on the -12 move.
    ''' </summary>
    <Fact>
    Public Sub ASerialBacAsksTheSeriesCode()
        Assert.Equal({"CODE SERIE ?", "CODE SERIE ?"}, P.Read("0014", "X12", "L260003"))
        P.Read("10000005", "Yes", "Yes")
        Program.WaitFor(Function() Moves("PALETTE='10000005' AND REF_INTERNE='L260003' AND QTE_UN_STOCK=-12") = 1)
    End Sub

    ''' <summary>
    ''' An article with no bac opens no dialog but shows the shuttle button. Tapping it and
    ''' answering 2 takes 2 from SHUTTLE.
    ''' </summary>
    <Fact>
    Public Sub AShuttleArticleWithoutBacThenShuttle()
        Assert.Empty(P.Read("ART0003"))
        Assert.True(CType(P.Screen, Alim).BtnShuttle.Visible)
        Assert.Equal({"QUANTITE ?"}, P.Tap(CType(P.Screen, Alim).BtnShuttle, "2"))
        Program.WaitFor(Function() Moves("PALETTE='SHUTTLE' AND ARTICLE='ART0003' AND QTE_UN_STOCK=-2") = 1)
    End Sub

    ''' <summary>
    ''' Bac 0015 has no stock, so confirming the out-of-stock sets RUPTURE and its date on the
    ''' server.
    ''' </summary>
    <Fact>
    Public Sub ABacWithoutStockIsMarkedOutOfStock()
        Assert.Equal({"PAS DE STOCK !" & vbCrLf & "VALIDER LA RUPTURE ?"}, P.Read("0015", "Yes"))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPBACSTOCK WHERE CB=15 AND RUPTURE=1 AND DTRUPTURE IS NOT NULL")) = 1)
    End Sub

    ''' <summary>
    ''' A container scanned before any bac and an unknown bac are both refused, and nothing reaches
    ''' the server.
    ''' </summary>
    <Fact>
    Public Sub AContainerFirstAndAnUnknownBacAreRefused()
        Assert.Equal({"SCANNEZ LE BAC AVANT LE CONTENANT !"}, P.Read("10000001"))
        Assert.Equal({"LE BAC N'EST PAS RECONNU!"}, P.Read("0099"))
        Assert.Equal(0L, P.Server("SELECT COUNT(*) FROM SPLocStockTb"))
    End Sub
End Class
