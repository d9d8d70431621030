Imports System.Windows.Forms
Imports Xunit

''' <summary>INVENTAIRE (F7): a location, then containers counted there.</summary>
<Collection("Program")>
Public Class InventaireTest
    Private ReadOnly P As Program

    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
        P.Key(Keys.F7)
    End Sub

    ''' <summary>
    ''' Container 10000001 holds 10. Counting 7 at A01-001 records ECART -3 locally for inventory 1,
    ''' and the server receives the 7.
    ''' </summary>
    <Fact>
    Public Sub ACountIsRecordedAndSentToTheServer()
        Assert.IsType(Of Inventaire)(P.Screen)
        Assert.Empty(P.Read("A01-001"))
        Assert.Equal({"QUANTITE ?"}, P.Read("10000001", "7"))
        Assert.Equal(-3D, CDec(P.Local("SELECT ECART FROM SPINVENTDET WHERE PALETTE='10000001' AND CBINVENT=1 AND LOC='A01-001' AND ARTICLE='ART0001'")))
        Program.WaitFor(Function() CDec(If(P.Server("SELECT QTE_UN_STOCK FROM SPINVENTDET WHERE PALETTE='10000001' AND CBINVENT=1 AND LOC='A01-001'"), 0D)) = 7D)
    End Sub

    ''' <summary>
    ''' Recounted at A01-005, the container opens no dialog and keeps a single line, now at A01-005
    ''' both locally and on the server.
    ''' </summary>
    <Fact>
    Public Sub AContainerCountedAgainElsewhereOnlyMoves()
        P.Read("A01-001")
        P.Read("10000001", "10")
        P.Read("A01-005")
        Assert.Empty(P.Read("10000001"))
        Dim Lines As DataRow() = P.Rows("SPINVENTDET", "PALETTE='10000001'")
        Assert.Single(Lines)
        Assert.Equal("A01-005", Lines(0)("LOC"))
        Program.WaitFor(Function() "A01-005".Equals(P.Server("SELECT LOC FROM SPINVENTDET WHERE PALETTE='10000001'")))
    End Sub

    ''' <summary>
    ''' An empty answer and "abc" both ask again, and Cancel leaves no line.
    ''' </summary>
    <Fact>
    Public Sub AContainerBeforeALocationAndAWrongCountAreNotRecorded()
        Assert.Equal({"SCANNEZ LA LOCALISATION AVANT LE CONTENANT !"}, P.Read("10000001"))
        P.Read("A01-001")
        Assert.Equal({"QUANTITE ?", "QUANTITE ?", "QUANTITE ?"}, P.Read("10000001", "", "abc", "Cancel"))
        Assert.Equal(0L, P.Local("SELECT COUNT(*) FROM SPINVENTDET"))
    End Sub

    ''' <summary>
    ''' BLOQUE=1 leaves no open inventory, and Reset(False) reloads without restoring the sample
    ''' data. Both a location and a container are then refused.
    ''' </summary>
    <Fact>
    Public Sub WithoutOneOpenInventoryNothingIsRecorded()
        P.Server("UPDATE SPINVENT SET BLOQUE=1")
        P.Reset(False)
        P.Key(Keys.F7)
        Assert.Equal({"AUCUN INVENTAIRE OUVERT !"}, P.Read("A01-001"))
        Assert.Equal({"AUCUN INVENTAIRE OUVERT !"}, P.Read("10000001"))
        Assert.Equal(0L, P.Local("SELECT COUNT(*) FROM SPINVENTDET"))
    End Sub
End Class
