Imports System.Windows.Forms
Imports Xunit

''' <summary>FUSION PALETTES (F5): a container emptied into another; an article moved between V-locations.</summary>
<Collection("Program")>
Public Class FusionTest
    Private ReadOnly P As Program

    ''' <summary>
    ''' Each test starts on FUSION PALETTES (F5) from a reset menu.
    ''' </summary>
    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
        P.Key(Keys.F5)
    End Sub

    ''' <summary>
    ''' 10000002 (5) is scanned three times as the container to empty. 10000001, of the same
    ''' article, then shows its new stock of 15 (10 + 5), and two FUSION moves of +5 and -5 reach
    ''' the server. 10000002 loses its loaded row.
    ''' </summary>
    <Fact>
    Public Sub AContainerMergedIntoOneOfTheSameArticle()
        Assert.IsType(Of Fus)(P.Screen)
        Assert.Empty(P.Read("10000002"))
        ' The same container again is still the one to empty, refreshed or not.
        Assert.Empty(P.Read("10000002"))
        ' A pending move for 10000002 is placed on the server between scans.
        P.Server("INSERT INTO SPLocStockTb(ARTICLE, PALETTE, LOC, QTE_UN_STOCK, ISNEW) VALUES('ART0001', '10000002', 'A01-002', 0, 1)")
        Assert.Empty(P.Read("10000002"))
        Assert.Equal({"NOUVEAU STOCK 10000001" & vbCrLf & "15"}, P.Read("10000001"))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE FUSION=1 AND ((PALETTE='10000001' AND QTE_UN_STOCK=5) OR (PALETTE='10000002' AND QTE_UN_STOCK=-5))")) = 2)
        Assert.Empty(P.Rows("SPLocStockTb", "PALETTE='10000002' AND ISNEW=0"))
    End Sub

    ''' <summary>
    ''' A target of another article is refused before anything is sent.
    ''' </summary>
    <Fact>
    Public Sub AContainerOfAnotherArticleIsRefused()
        P.Read("10000002")
        Assert.Equal({"L'ARTICLE NE CORRESPOND PAS !"}, P.Read("10000003"))
        Assert.Equal(0L, P.Server("SELECT COUNT(*) FROM SPLocStockTb"))
    End Sub

    ''' <summary>
    ''' Bac 0012 fills the grid with its article's stock, in this order.
    ''' </summary>
    <Fact>
    Public Sub ABacListsTheStockOfItsArticle()
        Assert.Empty(P.Read("0012"))
        Dim Shown As DataTable = CType(CType(P.Screen, Fus).DG.DataSource, DataTable)
        Assert.Equal({"VITRAGE", "10000002", "10000001", "0012"}, Shown.Rows.Cast(Of DataRow).Select(Function(R) CStr(R("PALETTE"))))
    End Sub

    ''' <summary>
    ''' V0001 lists ART0002. Scanning the article and then V0002 moves all 30, as +30 at V0002 and
    ''' -30 at V0001, both marked FUSION.
    ''' </summary>
    <Fact>
    Public Sub AnArticleMovedFromOneVLocationToAnother()
        Assert.Empty(P.Read("V0001"))
        Assert.Equal({"ART0002"}, CType(CType(P.Screen, Fus).DG.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(R) CStr(R("ARTICLE"))))
        Assert.Empty(P.Read("ART0002"))
        Assert.Empty(P.Read("V0002"))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE FUSION=1 AND ARTICLE='ART0002' AND ((LOC='V0002' AND QTE_UN_STOCK=30) OR (LOC='V0001' AND QTE_UN_STOCK=-30))")) = 2)
        ' The move done, the next V-location is a new source.
        Assert.Empty(P.Read("V0002"))
        Assert.Equal("CODE ARTICLE ?", CType(P.Screen, Fus).LblStat.Text)
    End Sub
End Class
