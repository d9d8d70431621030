' Contract for scanning screens: take a scanned string, a three-string load, forwarded key
' presses, and raise a button-click event.
Imports System.Windows.Forms
Public Interface IScanable
    Sub Scan(ByVal Value As String)
    Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String)
    Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    Event ButtonClicked(ByVal Sender As Object, ByVal e As System.EventArgs)
End Interface
