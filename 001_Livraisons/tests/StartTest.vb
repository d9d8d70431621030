Imports System.IO
Imports Xunit

<Collection("Program")>
Public Class StartTest
    Private ReadOnly P As Program

    Public Sub New(ByVal P As Program)
        Me.P = P
    End Sub

    <Fact>
    Public Sub StartsOnTheMenuWithTheLocalDatabaseUpgradedAndLoaded()
        P.Reset()
        Assert.IsType(Of MainControl)(P.Screen)
        Assert.True(File.Exists("\BACKUP\LivraisonDatabase.sdf"))
        Assert.Equal(0L, P.Local("SELECT COUNT(*) FROM SPQUERY"))
        Assert.Equal(10L, P.Local("SELECT COUNT(*) FROM SPLocStockTb"))
    End Sub
End Class
