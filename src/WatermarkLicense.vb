Imports System.IO
Imports System.Text

''' <summary>
''' Handles whether the user is running the version without watermark.
''' </summary>
''' <remarks>
''' The key that is put in is kept in a small text file in the user's
''' local application data folder. While a valid key is saved, the
''' watermark is not put on the videos. Without a key nothing needs to be
''' set, and the videos get the watermark.
''' </remarks>
Public Module WatermarkLicense

    ''' <summary>
    ''' True when the saved key is valid (so no watermark is put on).
    ''' </summary>
    Public Function IsRemoved() As Boolean
        ' The raw file text is checked. A missing or unreadable file counts as no valid key,
        ' so the watermark stays.
        Return SerialKey.IsValid(Read())
    End Function

    ''' <summary>
    ''' The saved key in its canonical form when it is valid, or "" otherwise.
    ''' </summary>
    Public Function CurrentKey() As String
        Dim key As String = StoredKey()
        If Not SerialKey.IsValid(key) Then Return ""
        Return key
    End Function

    ''' <summary>
    ''' The saved key in its canonical form when it reads as a key, or ""
    ''' otherwise.
    ''' </summary>
    Public Function StoredKey() As String
        Dim key As String = Read()
        Dim issuedOn As Date
        Dim updatesUntil As Date
        ' This only checks that the text reads as a key; the dates are discarded. A key
        ' returned here may still fail IsValid.
        If Not SerialKey.TryRead(key, issuedOn, updatesUntil) Then Return ""
        ' The stored text is normalized, so stray spacing or case in the file does not matter.
        Return SerialKey.Normalize(key)
    End Function

    ''' <summary>
    ''' Saves the key in its canonical form, after checking that it is
    ''' valid.
    ''' </summary>
    Public Sub Save(ByVal key As String)
        ' The key is normalized before the check, and nothing is written when it fails.
        Dim canonical As String = SerialKey.Normalize(key)
        If Not SerialKey.IsValid(canonical) Then Throw New InvalidOperationException("That key is not valid.")

        Dim keyPath As String = StorePath()
        Dim folder As String = Path.GetDirectoryName(keyPath)
        ' This creates any missing folders in the chain.
        If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)

        ' The text is written without a byte-order mark, so the file holds only the canonical
        ' key.
        File.WriteAllText(keyPath, canonical, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Clears the saved key so that the next videos get a
    ''' watermark again.
    ''' </summary>
    Public Sub Clear()
        Dim path As String = StorePath()

        ' A missing file is not an error here. A failing delete is not caught.
        If File.Exists(path) Then File.Delete(path)
    End Sub

    ' Reads the saved key as it was written, or "" when there is no file
    ' or it cannot be read.
    Private Function Read() As String
        ' Any read error is treated as no key.
        Try
            Dim path As String = StorePath()
            If Not File.Exists(path) Then Return ""

            Return File.ReadAllText(path)
        Catch
            Return ""
        End Try
    End Function

    ' The key file lives in the user's local application data folder.
    Private Function StorePath() As String
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Return Path.Combine(folder, "lordeTro", "KaraokeMaker", "watermark.key")
    End Function

End Module
