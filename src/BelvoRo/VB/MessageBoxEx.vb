Namespace BelvoRo.VB
''' <summary>
''' MessageBox that can be silenced for unattended runs: with Suppress set, Show shows nothing and
''' returns DialogResult.None. The text of the last call is kept in LastMessage either way.
''' </summary>
Public Class MessageBoxEx
    Public Shared Property Suppress As Boolean = False
    Public Shared Property LastMessage As String

    ''' <summary>
    ''' Shows the text with the exception's detail below it.
    ''' </summary>
    Public Shared Function Show(ByVal aOwner As IWin32Window, ByVal aText As String, ByVal aCaption As String, ByVal aException As Exception) As DialogResult
        LastMessage = aText
        If Suppress Then Return DialogResult.None
        Return MessageBox.Show(aOwner, aText & vbCrLf & vbCrLf & aException.ToString, aCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Function

    Public Shared Function Show(ByVal aOwner As IWin32Window, ByVal aText As String, ByVal aCaption As String, ByVal aButtons As MessageBoxButtons, ByVal aIcon As MessageBoxIcon, ByVal aDefaultButton As MessageBoxDefaultButton) As DialogResult
        LastMessage = aText
        If Suppress Then Return DialogResult.None
        Return MessageBox.Show(aOwner, aText, aCaption, aButtons, aIcon, aDefaultButton)
    End Function
End Class
End Namespace
