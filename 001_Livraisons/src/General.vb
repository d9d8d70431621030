' Shared helpers for the app: dialogs that any thread can open, a sound alert, null substitution
' and decimal-separator conversion. Message, _Loc and InputBox marshal onto _Main's thread with
' Invoke. There the matching function ending in F builds a Mess, ChoixLoc or Input form, records
' it in Messa or Inpt where that applies, and returns its modal result. _Main must be set before
' any of these is called. BeepBeep plays the BUZZ resource through the Coredll PlaySound call on a
' new thread.
Imports System.Runtime.InteropServices
Imports System.Data.SqlServerCe
Imports System.Windows.Forms
Imports Intermec.DataCollection


Module General


    Public Delegate Sub BeepD()
    Public _Stop As Boolean
    Public Ds As DataLink
    Private SoundByte() As Byte

    ''' <summary>
    ''' Flag values passed to PlaySound; only SND_MEMORY is used here, telling it the byte array
    ''' holds the whole sound data rather than a name.
    ''' </summary>
    Enum PlaySoundFlags As Long
        SND_SYNC = &H0        ' Play synchronously (default)
        SND_ASYNC = &H1        ' Play asynchronously
        SND_NODEFAULT = &H2        ' Silence (!default) if sound not found
        SND_MEMORY = &H4        ' pszSound points to a memory file
        SND_LOOP = &H8        ' Loop the sound until next sndPlaySound
        SND_NOSTOP = &H10       ' Don't stop any currently playing sound
        SND_NOWAIT = &H2000     ' Don't wait if the driver is busy
        SND_ALIAS = &H10000    ' Name is a registry alias
        SND_ALIAS_ID = &H110000 ' Alias is a predefined ID
        SND_FILENAME = &H20000  ' Name is file name
        SND_RESOURCE = &H40004  ' Name is resource name or atom
        SND_PURGE = &H40       ' Purge non-static events for task
    End Enum


    ''' <summary>
    ''' Runs on the thread that BeepBeep starts, so the caller is not held while the sound plays;
    ''' any failure is shown in a message box instead of ending the thread with an exception.
    ''' </summary>
    Private Sub Beep()

        SoundByte = My.Resources.BUZZ

        Try

            'Play the beep
            PlaySound(SoundByte, IntPtr.Zero, PlaySoundFlags.SND_MEMORY)
        Catch ex As Exception

            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Declare Sub PlaySound Lib "Coredll" Alias "PlaySound" (ByVal szSound() As Byte, ByVal hModule As IntPtr, ByVal flags As Long)

    ''' <summary>
    ''' Returns Substitute when Value is DBNull or Nothing, otherwise Value unchanged; for example
    ''' IsNull(DBNull.Value, 0) gives 0 and IsNull("A", 0) gives "A".
    ''' </summary>
    Public Function IsNull(ByVal Value, ByVal Substitute)


        If IsDBNull(Value) Then Return Substitute
        If Value Is Nothing Then Return Substitute
        Return Value

    End Function

    Public Property Inpt As Input
    Public Property Messa As Mess


    Private Delegate Function MessageD(ByVal Text As String, ByVal Ok As String, ByVal Title As String, ByVal ValidOnScan As String) As DialogResult
    ''' <summary>
    ''' Ok and ValidOnScan travel as strings inside the String array passed to Invoke and are turned
    ''' back into Boolean by MessageF; the Object that Invoke returns is converted to Integer to
    ''' give the DialogResult.
    ''' </summary>
    Public Function Message(ByVal Text As String, Optional ByVal Ok As Boolean = True, Optional ByVal Title As String = Nothing, Optional ByVal ValidOnScan As Boolean = True) As DialogResult
        Dim d As New MessageD(AddressOf MessageF)
        Message = CInt(_Main.Invoke(d, New String() {Text, CStr(Ok), Title, CStr(ValidOnScan)}))
    End Function

    ''' <summary>
    ''' Runs on _Main's thread; Messa points at the new dialog so other code can reach it while it
    ''' is open.
    ''' </summary>
    Private Function MessageF(ByVal Text As String, ByVal Ok As String, ByVal Title As String, ByVal ValidOnScan As String) As DialogResult

        Dim d As New Mess
        Messa = d
        d.LoadVal(Text, CBool(Ok), Title, CBool(ValidOnScan))
        Return d.ShowDialog

    End Function

    Public _Main As Main
    Private Delegate Function LocD() As String
    ''' <summary>
    ''' Shows ChoixLoc on _Main's thread and returns the caption of the site pressed, or Nothing.
    ''' </summary>
    Public Function _Loc() As String
        Return CStr(_Main.Invoke(New LocD(AddressOf LocF)))
    End Function

    Private Function LocF() As String
        Dim d As New ChoixLoc
        d.LoadVal()
        Select Case d.ShowDialog
            Case DialogResult.OK
                Return d.BtnOK.Text
            Case DialogResult.No
                Return d.BtnNO.Text
        End Select
        Return Nothing
    End Function
    Private Delegate Function InputBoxD(ByVal Text As String, ByVal Defaut As String, ByVal Title As String, ByVal AutoValidLength As Integer) As String
    ''' <summary>
    ''' Returns the text typed or scanned, or "Cancel" when the user cancels; if the Invoke call
    ''' throws, the error text is first shown through Message and "Cancel" is returned as well.
    ''' </summary>
    Public Function InputBox(ByVal Text As String, Optional ByVal Defaut As String = Nothing, Optional ByVal Title As String = Nothing, Optional ByVal AutoValidLength As Integer = 0) As String

        Try

            InputBox = CStr(_Main.Invoke(New InputBoxD(AddressOf InputBoxF), New Object() {Text, Defaut, Title, AutoValidLength}))

        Catch ex As Exception
            Message(ex.Message)
            Return "Cancel"
        End Try

    End Function

    ''' <summary>
    ''' Waits one second on the calling thread before building the dialog, then keeps it in Inpt
    ''' while it is shown; a No result gives "Cancel", any other result gives the text box content.
    ''' </summary>
    Public Function InputBoxF(ByVal Text As String, ByVal Defaut As String, ByVal Title As String, ByVal AutoValidLength As Integer) As String

        System.Threading.Thread.Sleep(1000)

        Dim d As New Input
        Inpt = d
        d.LoadVal(Text, Defaut, Title, AutoValidLength)
        If d.ShowDialog = DialogResult.No Then Return "Cancel"

        Return d.Result.Text

    End Function


    ''' <summary>
    ''' Starts Beep on a new thread so the caller continues at once.
    ''' </summary>
    Public Sub BeepBeep()
        Dim T As New Threading.Thread(AddressOf Beep)
        T.Start()
    End Sub


    ''' <summary>
    ''' IsNumeric("0.0") is True when the current culture uses a dot as decimal separator, so commas
    ''' become dots, e.g. "1,5" gives "1.5"; otherwise dots become commas, e.g. "1.5" gives "1,5".
    ''' </summary>
    Public Function ConvertLocal(ByVal Value As String) As String

        If IsNumeric("0.0") Then
            Return Value.Replace(",", ".")
        Else
            Return Value.Replace(".", ",")
        End If


    End Function

End Module
