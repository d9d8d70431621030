Imports System.Windows.Forms
Imports Xunit

''' <summary>CONSO DIRECTE (F4): a container, or an article at a V-location, consumed.</summary>
<Collection("Program")>
Public Class ConsDirecteTest
    Private ReadOnly P As Program

    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
        P.Key(Keys.F4)
    End Sub

    <Fact>
    Public Sub AWholeContainerAndPartOfAnArticleAtAVLocation()
        Assert.IsType(Of ConsDirecte)(P.Screen)
        ' The whole container (5) is confirmed twice and sent as -5 with TERM=1.
        Assert.Equal({"CONSOMMER TOUTE LA QUANTITE 5 ?", "CONFIRMEZ VOUS CONSOMMER TOUTE LA QUANTITE 5 ?"}, P.Read("10000002", "Yes", "Yes"))
        P.Read("V0001")
        ' At V0001 the article holds 30. Answering No, then 4, then "not empty" leaves 26 loaded
        ' and sends -4 at VITRAGE with TERM=0.
        Assert.Equal({"CONSOMMER TOUTE LA QUANTITE 30 ?", "QUANTITE ?", "LE CONTENANT EST-IL VIDE ?"}, P.Read("ART0002", "No", "4", "No"))
        Assert.Equal(26D, CDec(P.Rows("SPLocStockTb", "LOC='V0001' AND ISNEW=0")(0)("QTE_UN_STOCK")))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND ((PALETTE='10000002' AND QTE_UN_STOCK=-5 AND TERM=1) OR (PALETTE='VITRAGE' AND LOC='V0001' AND QTE_UN_STOCK=-4 AND TERM=0))")) = 2)
    End Sub

    <Fact>
    Public Sub AWholeContainerWithAFractionalQuantity()
        P.Server("UPDATE SPLocStock SET QTE_UN_STOCK=2.5 WHERE PALETTE='10000002'")
        ' The confirmation shows the fraction as 2.5, and the container's loaded row is gone once
        ' it is consumed whole.
        Assert.Equal("CONFIRMEZ VOUS CONSOMMER TOUTE LA QUANTITE 2.5 ?", P.Read("10000002", "Yes", "Yes")(1))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND PALETTE='10000002' AND QTE_UN_STOCK=-2.5 AND TERM=1")) = 1)
        Assert.Empty(P.Rows("SPLocStockTb", "PALETTE='10000002' AND ISNEW=0"))
    End Sub

    <Fact>
    Public Sub AZeroQuantityAndAnUnknownContainerSendNothing()
        ' A quantity of 0 is cancelled, an unknown container is named in its message, and the
        ' server's table stays empty.
        Assert.Equal({"CONSOMMER TOUTE LA QUANTITE 10 ?", "QUANTITE ?", "QUANTITE 0 SAISIE ANNULEE!"}, P.Read("10000001", "No", "0"))
        Assert.Equal({"LE CONTENANT 19999999 N'EXISTE PAS !"}, P.Read("19999999"))
        Assert.Equal(0L, P.Server("SELECT COUNT(*) FROM SPLocStockTb"))
    End Sub
End Class
