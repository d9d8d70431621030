Imports System.Windows.Forms
Imports Xunit

''' <summary>ASSOCIER LOT (F8): a container, then its 34-digit lot.</summary>
<Collection("Program")>
Public Class AssoTest
    Private ReadOnly P As Program

    ''' <summary>
    ''' Each test opens ASSOCIER LOT with F8 from a reset menu.
    ''' </summary>
    Public Sub New(ByVal P As Program)
        Me.P = P
        P.Reset()
        P.Key(Keys.F8)
    End Sub

    <Fact>
    Public Sub AContainerThenALotAsksTheLabelOnTheServer()
        ' Thirty-four characters, the lot length this screen takes.
        Dim Lot As String = New String("7"c, 34)
        Assert.IsType(Of Asso)(P.Screen)
        Assert.Empty(P.Read("10000001"))
        Assert.Empty(P.Read(Lot))
        ' Neither read shows a dialog. The lot is written to the container's SPETIQUMAG row, and
        ' the local SPQUERY queue then drains.
        Program.WaitFor(Function() Lot.Equals(P.Server("SELECT LOT FROM SPETIQUMAG WHERE PALETTE='10000001'")))
        Program.WaitFor(Function() CLng(P.Local("SELECT COUNT(*) FROM SPQUERY")) = 0)
    End Sub

    <Fact>
    Public Sub AnyOtherCodeIsNotRecognised()
        ' A location code is refused on this screen.
        Assert.Equal({"CODE NON RECONNU !"}, P.Read("A01-001"))
    End Sub
End Class
