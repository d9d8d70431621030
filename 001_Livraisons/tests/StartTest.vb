Imports System.IO
Imports Xunit

<Collection("Program")>
Public Class StartTest
    Private ReadOnly P As Program

    Public Sub New(ByVal P As Program)
        ' Unlike the other test classes, the constructor does not reset, so the first test resets
        ' itself to check the start.
        Me.P = P
    End Sub

    ''' <summary>Start and first load on mains power: the local database upgraded, then filled from the server.</summary>
    <Fact>
    Public Sub StartsOnTheMenuWithTheLocalDatabaseUpgradedAndLoaded()
        P.Reset()
        Assert.IsType(Of MainControl)(P.Screen)
        Assert.True(File.Exists("\BACKUP\LivraisonDatabase.sdf"))
        ' After the start, SPQUERY is empty and the 10 stock rows have come from the server.
        Assert.Equal(0L, P.Local("SELECT COUNT(*) FROM SPQUERY"))
        Assert.Equal(10L, P.Local("SELECT COUNT(*) FROM SPLocStockTb"))
    End Sub

    <Fact>
    Public Sub TheConnectionPictureFollowsTheConnection()
        Dim Menu As MainControl = CType(P.Screen, MainControl)
        ' The picture is cleared first, so the wait only succeeds once the connection sets it
        ' again.
        General._Main.Invoke(Sub() Menu.PB.Image = Nothing)
        Assert.True(General.Ds.OpenConnection)
        Program.WaitFor(Function() General._Main.Invoke(Function() Menu.PB.Image) IsNot Nothing)
    End Sub
End Class
