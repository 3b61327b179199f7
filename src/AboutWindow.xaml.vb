' Shows and changes the license key that controls the watermark. On load and on RefreshExpiry, the
' key stored by WatermarkLicense decides between two UI states: unlocked (key box and apply button
' disabled, remove button shown) and locked (the reverse). A typed key is checked by SerialKey for
' expiry, then validity, before it is saved. Removing the key clears storage and returns to the
' locked state. Editing the box clears any error message.
Imports System.Windows
Imports System.Diagnostics

Public Class AboutWindow

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RefreshExpiry()
    End Sub

    ''' <summary>
    ''' Reflects the current license state (key + expiry) in the dialog, and
    ''' surfaces an error when a previously-typed key has since expired.
    ''' </summary>
    Public Sub RefreshExpiry()
        Dim stored As String = WatermarkLicense.StoredKey()
        If SerialKey.IsValid(stored) Then
            KeyBox.Text = stored
            ShowUnlocked()
            Exit Sub
        End If

        ' A disabled KeyBox means the dialog was in the unlocked state, so the stored key must be
        ' put back once ShowLocked re-enables it; otherwise text the user typed is kept unless the
        ' box is empty and a key is stored.
        Dim preserveTypedText As Boolean = Not KeyBox.IsEnabled
        ShowLocked()
        If preserveTypedText OrElse (KeyBox.Text.Length = 0 AndAlso stored.Length > 0) Then
            KeyBox.Text = stored
        End If
        ' Set after ShowLocked, because ShowLocked clears KeyError.
        If SerialKey.IsExpired(KeyBox.Text) Then
            KeyError.Text = "That key has expired."
        End If
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub Link_Click(sender As Object, e As Navigation.RequestNavigateEventArgs)
        e.Handled = True
        Try
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
        Catch
            MessageBox.Show("Could not open " & e.Uri.AbsoluteUri, "lordeTro Karaoke Maker", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    Private Sub RemoveWatermark_Click(sender As Object, e As RoutedEventArgs)
        ' Expiry is checked before validity so that an expired key gets the expiry message rather
        ' than the generic one.
        If SerialKey.IsExpired(KeyBox.Text) Then
            KeyError.Text = "That key has expired."
            Return
        End If

        If Not SerialKey.IsValid(KeyBox.Text) Then
            KeyError.Text = "That key is not valid."
            Return
        End If

        WatermarkLicense.Save(KeyBox.Text)
        ' After saving, the box shows the key as WatermarkLicense reports it, not the raw typed
        ' text.
        KeyBox.Text = WatermarkLicense.CurrentKey()
        ShowUnlocked()
    End Sub

    Private Sub RemoveKey_Click(sender As Object, e As RoutedEventArgs)
        WatermarkLicense.Clear()
        KeyBox.Text = ""
        ShowLocked()
    End Sub

    Private Sub KeyBox_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)
        ' Guards against KeyError not yet being set when this event fires.
        If KeyError Is Nothing Then Return
        KeyError.Text = ""
    End Sub

    Private Sub ShowUnlocked()
        KeyBox.IsEnabled = False
        RemoveWatermarkButton.IsEnabled = False
        RemoveKeyButton.Visibility = Visibility.Visible
        KeyError.Text = ""
    End Sub

    Private Sub ShowLocked()
        KeyBox.IsEnabled = True
        RemoveWatermarkButton.IsEnabled = True
        RemoveKeyButton.Visibility = Visibility.Collapsed
        KeyError.Text = ""
    End Sub

End Class
