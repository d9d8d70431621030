Imports System.Windows.Forms
Imports Xunit

''' <summary>CONSOMMATION (F3): containers and cartons consumed against a series' needs.</summary>
<Collection("Program")>
Public Class ConsomTest
    Private ReadOnly P As Program

    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
        P.Key(Keys.F3)
    End Sub

    ''' <summary>
    ''' The current screen cast to Consom, to reach its grid and buttons.
    ''' </summary>
    Private ReadOnly Property Screen As Consom
        Get
            Return CType(P.Screen, Consom)
        End Get
    End Property

    ''' <summary>
    ''' The need of one article in a series, read from the first matching row of the loaded
    ''' SPPISTOLPRD.
    ''' </summary>
    Private Function Need(ByVal Piece As String, ByVal Article As String) As Decimal
        Return CDec(P.Rows("SPPISTOLPRD", "PIECE='" & Piece & "' AND ARTICLE='" & Article & "'")(0)("QTE_UN_STOCK"))
    End Function

    ''' <summary>
    ''' Series GC2600000001 lists three lines and shows Terminer. Container 10000001, declared not
    ''' empty, consumes one unit, which leaves a need of 2 for ART0001 and sends a move that carries
    ''' the series as REF_INTERNE.
    ''' </summary>
    <Fact>
    Public Sub AContainerConsumedForASeriesNeed()
        Assert.Empty(P.Read("GC2600000001"))
        Assert.Equal(3, CType(Screen.DG.DataSource, DataView).Count)
        Assert.True(Screen.BtnTerm.Visible)
        Assert.Equal({"LE CONTENANT EST-IL VIDE ?"}, P.Read("10000001", "No"))
        Assert.Equal(2D, Need("GC2600000001", "ART0001"))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND PALETTE='10000001' AND QTE_UN_STOCK=-1 AND REF_INTERNE='GC2600000001'")) = 1)
    End Sub

    ''' <summary>
    ''' Asking 7 from 10000005 exceeds the 6 needed for ART0004, so the entry is cancelled and the
    ''' need stays unchanged. The article of 10000003 is not on the series, and nothing is sent.
    ''' </summary>
    <Fact>
    Public Sub MoreThanTheNeedAndArticlesOffTheSeriesAreRefused()
        P.Read("GC2600000001")
        Assert.Equal({"QUANTITE ?", "LE CONTENANT EST-IL VIDE ?", "VOUS VOULEZ CONSOMMER PLUS QUE LE BESOIN SAISIE ANNULEE!"}, P.Read("10000005", "7", "No"))
        Assert.Equal({"L'ARTICLE N'EST PAS SUR LA SERIE OU EST DEJA CONSOMME !"}, P.Read("10000003"))
        Assert.Equal(6D, Need("GC2600000001", "ART0004"))
        Assert.Equal(0L, P.Server("SELECT COUNT(*) FROM SPLocStockTb"))
    End Sub

    ''' <summary>
    ''' ART0003 at SHUTTLE lists its stock in a single message and shows the shuttle button. Sending
    ''' the whole order clears its need of 2 with one -2 SHUTTLE move.
    ''' </summary>
    <Fact>
    Public Sub AnArticleAtShuttleIsBookedOnShuttle()
        P.Read("GC2600000001")
        Dim Seen As List(Of String) = P.Read("ART0003")
        Assert.StartsWith("STOCK :" & vbCrLf, Assert.Single(Seen))
        Assert.Contains("SHUTTLE 10000004", Seen(0))
        Assert.True(Screen.BtnShuttle.Visible)
        Assert.Equal({"ENVOYER TOUTE LA COMMANDE ?"}, P.Tap(Screen.BtnShuttle, "Yes"))
        Assert.Equal(0D, Need("GC2600000001", "ART0003"))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND PALETTE='SHUTTLE' AND ARTICLE='ART0003' AND QTE_UN_STOCK=-2 AND REF_INTERNE='GC2600000001'")) = 1)
    End Sub

    ''' <summary>
    ''' With launch L260003 scanned instead of a series, the whole container 10000001 (10) is
    ''' consumed with TERM=1 and the launch as REF_INTERNE.
    ''' </summary>
    <Fact>
    Public Sub ALaunchConsumesTheWholeContainer()
        P.Read("L260003")
        Assert.Equal({"CONSOMMER TOUTE LA QUANTITE 10 ?", "CONFIRMEZ VOUS CONSOMMER TOUTE LA QUANTITE 10 ?"}, P.Read("10000001", "Yes", "Yes"))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND PALETTE='10000001' AND QTE_UN_STOCK=-10 AND TERM=1 AND REF_INTERNE='L260003'")) = 1)
    End Sub

    ''' <summary>
    ''' Under a launch, a fractional whole container is also sent as -2.5, not rounded.
    ''' </summary>
    <Fact>
    Public Sub ALaunchConsumesAFractionalQuantityWhole()
        P.Server("UPDATE SPLocStock SET QTE_UN_STOCK=2.5 WHERE PALETTE='10000002'")
        P.Read("L260003")
        P.Read("10000002", "Yes", "Yes")
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND PALETTE='10000002' AND QTE_UN_STOCK=-2.5 AND TERM=1")) = 1)
    End Sub

    ''' <summary>
    ''' Series GE2600000002 hides Terminer. Carton 1000000001 is marked prepared and leaves the
    ''' loaded PALETTESLIVR, ART0002's need drops to 1, and the ET_BESOIN row with ET_GLOBAL=2 holds
    ''' 1.
    ''' </summary>
    <Fact>
    Public Sub ACartonPreparedForASeries()
        P.Read("GE2600000002")
        Assert.False(Screen.BtnTerm.Visible)
        Assert.Empty(P.Read("1000000001"))
        Assert.Equal(1D, Need("GE2600000002", "ART0002"))
        Assert.Empty(P.Rows("PALETTESLIVR", "CB=1000000001"))
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPCOLISLIVR WHERE CB=1000000001 AND PREPAR=1")) = 1 AndAlso CDec(P.Server("SELECT QTE_UN_STOCK FROM ET_BESOIN WHERE ET_GLOBAL=2")) = 1D)
    End Sub

    ''' <summary>
    ''' Without a series, a container is refused.
    ''' </summary>
    <Fact>
    Public Sub AContainerBeforeAnySeriesIsRefused()
        Assert.Equal({"VOUS N'AVEZ PAS SCANNE DE SERIE !"}, P.Read("10000001"))
        ' An article at SHUTTLE offers no shuttle button before a series: it sends the series' needs.
        Assert.Contains("SHUTTLE 10000004", Assert.Single(P.Read("ART0003")))
        Assert.False(Screen.BtnShuttle.Visible)
    End Sub

    ''' <summary>
    ''' With the server stopped, the consumption stays in the local database as ISNEW=1. Once the
    ''' connection is back, Terminer sends it with its series.
    ''' </summary>
    <Fact>
    Public Sub TerminerSendsWhatWaits()
        P.Read("GC2600000001")
        P.StopServer()
        Try
            P.Read("10000001", "No")
        Finally
            P.StartServer()
        End Try
        Assert.Equal(1L, P.Local("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND PALETTE='10000001'"))
        Program.WaitFor(Function() General.Ds.OpenConnection)
        P.Tap(Screen.BtnTerm)
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE ISNEW=1 AND PALETTE='10000001' AND REF_INTERNE='GC2600000001'")) = 1)
    End Sub
End Class
