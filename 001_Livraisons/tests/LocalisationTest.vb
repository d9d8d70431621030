Imports System.Windows.Forms
Imports Xunit

''' <summary>LOCALISATION (F1): containers or cartons, then a location.</summary>
<Collection("Program")>
Public Class LocalisationTest
    Private ReadOnly P As Program

    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
        P.Key(Keys.F1)
        ' The screen keeps its list from one visit to the next.
        General._Main.Invoke(Sub() CType(P.Screen, ChangeLoc).TBCHANGELOC.Clear())
    End Sub

    <Fact>
    Public Sub TwoContainersThenALocationMoveBothOnTheServer()
        Assert.IsType(Of ChangeLoc)(P.Screen)
        Assert.Empty(P.Read("10000001"))
        Assert.Empty(P.Read("10000002"))
        Assert.Empty(P.Read("A01-005"))
        Assert.Equal(2, P.Rows("SPLocStockTb", "LOC='A01-005'").Length)
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE LOC='A01-005' AND ISMODIFIED=1 AND PALETTE IN ('10000001','10000002')")) = 2)
    End Sub

    ''' <summary>
    ''' 10000002 waits in the list while CONSO DIRECTE consumes it whole. Back on the screen the
    ''' list still holds it, and the location still reaches its row on the server.
    ''' </summary>
    <Fact>
    Public Sub AContainerConsumedWhileWaitingStillTakesTheLocation()
        P.Read("10000002")
        P.Key(Keys.Escape)
        P.Key(Keys.F4)
        P.Read("10000002", "Yes", "Yes")
        P.Key(Keys.Escape)
        P.Key(Keys.F1)
        P.Read("10000001")
        P.Read("A01-005")
        Program.WaitFor(Function() CLng(P.Server("SELECT COUNT(*) FROM SPLocStockTb WHERE PALETTE='10000002' AND LOC='A01-005' AND ISMODIFIED=1")) = 1)
    End Sub

    ''' <summary>
    ''' A ten-digit carton followed by a location updates the carton's LOC on the server through the
    ''' local SPQUERY queue, which then empties.
    ''' </summary>
    <Fact>
    Public Sub ACartonThenALocationUpdatesTheCartonOnTheServer()
        Assert.Empty(P.Read("1000000003"))
        Assert.Empty(P.Read("B02-001"))
        Program.WaitFor(Function() "B02-001".Equals(P.Server("SELECT LOC FROM SPCOLISLIVR WHERE CB=1000000003")))
        Program.WaitFor(Function() CLng(P.Local("SELECT COUNT(*) FROM SPQUERY")) = 0)
    End Sub

    ''' <summary>
    ''' A location before any product, seven letters with no dash, and an unknown container each
    ''' give their own message.
    ''' </summary>
    <Fact>
    Public Sub WrongCodesAndOrderAreRefused()
        Assert.Equal({"SCANNEZ LE PRODUIT AVANT LA LOCALISATION !"}, P.Read("A01-005"))
        Assert.Equal({"CE N'EST PAS UN CODE LOCALISATION !"}, P.Read("ABCDEFG"))
        Assert.Equal({"LE CONTENANT N'EST PAS RECONNU ! VEUILLEZ ACTUALISER !"}, P.Read("19999999"))
    End Sub

    ''' <summary>
    ''' B02-001 already holds 10000003 of ART0002. A single warning lists it, and 10000001 moves
    ''' there all the same.
    ''' </summary>
    <Fact>
    Public Sub ALocationHoldingAnotherArticleWarnsThenMoves()
        P.Read("10000001")
        Dim Seen As List(Of String) = P.Read("B02-001")
        Assert.Single(Seen)
        Assert.Contains("L'EMPLACEMENT A DEJA DES CONTENANTS !", Seen(0))
        Assert.Contains("10000003 ART0002", Seen(0))
        Assert.Equal("B02-001", P.Rows("SPLocStockTb", "PALETTE='10000001'")(0)("LOC"))
    End Sub

    ''' <summary>
    ''' Delete drops the newest row, 10000002, which sits on top, and 10000001 remains first.
    ''' </summary>
    <Fact>
    Public Sub CancelDropsTheTopRowStillWithoutLocation()
        Dim Screen As ChangeLoc = CType(P.Screen, ChangeLoc)
        P.Read("10000001")
        P.Read("10000002")
        Dim Rows As Integer = Screen.TBCHANGELOC.Rows.Count
        P.Key(Keys.Delete)
        Assert.Equal(Rows - 1, Screen.TBCHANGELOC.Rows.Count)
        Assert.Equal("10000001", Screen.TBCHANGELOC.Rows(0)("PALETTE"))
    End Sub
End Class
