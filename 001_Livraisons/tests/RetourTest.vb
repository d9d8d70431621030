Imports System.Windows.Forms
Imports Xunit

''' <summary>RETOUR DE PROD (F6): a quantity returned to a container or to an article at a V-location.</summary>
<Collection("Program")>
Public Class RetourTest
    Private ReadOnly P As Program

    ''' <summary>
    ''' Each test starts from a reset program with F6 already pressed, so the Retour screen is open
    ''' before the test body runs.
    ''' </summary>
    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
        P.Key(Keys.F6)
    End Sub

    <Fact>
    Public Sub AQuantityReturnedToAContainer()
        Assert.IsType(Of Retour)(P.Screen)
        ' Read gives back the prompts shown while it enters its values: scanning container
        ' 10000001 asks for the quantity, and 3 answers it without a further message.
        Assert.Equal({"QUANTITE ?"}, P.Read("10000001", "3"))
        ' The container's existing local row keeps its quantity of 13. The return of 3 is written
        ' as a separate new row, which the wait at the end finds on the server.
        Assert.Equal(13D, CDec(P.Rows("SPLocStockTb", "PALETTE='10000001' AND ISNEW=0")(0)("QTE_UN_STOCK")))
        P.Read("10000002", "1")
        ' The grid lists returns newest first, so 10000002 comes before 10000001.
        Assert.Equal({"10000002", "10000001"}, CType(CType(P.Screen, Retour).DG.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(R) CStr(R("PALETTE"))))
        ' The rows reach the server in the background, so the test polls until the count matches
        ' instead of asserting once.
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE PALETTE='10000001' AND ISRETOUR=1 AND ISNEW=1 AND QTE_UN_STOCK=3")) = 1)
    End Sub

    <Fact>
    Public Sub ArticlesReturnedAtAVLocationKnownThereOrNew()
        P.Read("V0001")
        Assert.Equal({"QUANTITE ?"}, P.Read("ART0002", "2"))
        P.Read("V0002")
        Assert.Equal({"QUANTITE ?"}, P.Read("ART0005", "1"))
        ' Both article returns are recorded under the container VITRAGE with their own location
        ' and quantity, so exactly 2 rows must arrive.
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE PALETTE='VITRAGE' AND ISRETOUR=1 AND ((LOC='V0001' AND ARTICLE='ART0002' AND QTE_UN_STOCK=2) OR (LOC='V0002' AND ARTICLE='ART0005' AND QTE_UN_STOCK=1))")) = 2)
    End Sub

    <Fact>
    Public Sub UnknownContainersWrongQuantitiesAndCancelSendNothing()
        Assert.Equal({"CONTENANT NON RECONNU !"}, P.Read("19999999"))
        ' A quantity of abc is refused and the question is asked again; Cancel then ends the
        ' entry.
        Assert.Equal({"QUANTITE ?", "QUANTITE ?", "SAISIE ANNULEE!"}, P.Read("10000001", "abc", "Cancel"))
        ' None of the three cases may send anything, so the server table stays empty.
        Assert.Equal(0L, P.Server("SELECT COUNT(*) FROM SPLocStockTb"))
    End Sub
End Class
