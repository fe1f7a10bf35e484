Partial Public Class frmMain
    ''' <summary>
    ''' Asks IsInputKey once per key press and hands its answer on. Mono's message loop, unlike .NET's,
    ''' calls IsInputKey a second time for a key it accepted, which would run the key's action
    ''' (a step, Tab, Space) twice; a key marked here as an input key is not asked again.
    ''' </summary>
    Private Sub frmMain_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        e.IsInputKey = IsInputKey(e.KeyData)
    End Sub
End Class
