' Stand-in for the terminal's scanner SDK (Intermec.DataCollection) and the MapKeyBoard scanner
' control built on it: only the members the program calls. There is no scanner here: each line
' read from standard input is one trigger press followed, unless the press is cancelled, by one read.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Intermec.DataCollection

    Public Class BarcodeReadEventArgs
        Inherits EventArgs
        Public strDataBuffer As String

        Public Sub New(ByVal Data As String)
            strDataBuffer = Data
        End Sub
    End Class

    Public Class BarcodeReaderException
        Inherits Exception

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Namespace

Namespace MapKeyBoard

    Public Class IntermecBarcodescanControl
        Inherits Control

        Public Event GoodReadEvent(ByVal sender As Object, ByVal bre As Intermec.DataCollection.BarcodeReadEventArgs)
        Public Event ScanPressed(ByVal sender As Object, ByVal e As CancelEventArgs)
        Private _Stopped As Boolean

        Public Sub New()
            Dim Reader As New Threading.Thread(AddressOf ReadInput)
            Reader.IsBackground = True
            Reader.Start()
        End Sub

        Private Sub ReadInput()
            Dim Line As String = Console.In.ReadLine
            Do Until Line Is Nothing Or _Stopped
                Dim Press As New CancelEventArgs
                RaiseEvent ScanPressed(Me, Press)
                If Not Press.Cancel And Not _Stopped Then RaiseEvent GoodReadEvent(Me, New Intermec.DataCollection.BarcodeReadEventArgs(Line))
                Line = Console.In.ReadLine
            Loop
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            _Stopped = True
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
