Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Stateless validator for v2 serial keys.
'''
''' A key encodes the creation day it was minted on (days since 2020-01-01 as
''' a 20-bit number spread over 4 base32 characters) plus 60 random bits,
''' joined by an HMAC-SHA256 based 8-character tag keyed with the shared
''' secret below. A key is valid for 6 months after the minting date.
'''
''' Changing the secret or alphabet invalidates every key already handed out.
''' </summary>
Public Module SerialKey

    Private Const Alphabet As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789" ' no 0/O/1/I/L
    Private ReadOnly Epoch As New DateTime(2020, 1, 1)

    ''' <summary>A fresh v2 key (with dashes) stamped with today's date.</summary>
    Public Function Create() As String
        Return Create(DateTime.Today)
    End Function

    ''' <summary>A fresh v2 key (with dashes) stamped with the given date.</summary>
    Public Function Create(createdOn As DateTime) As String
        ' Whole days since the epoch. A date before it goes negative, and anything past 0xFFFFF
        ' (1,048,575 days) cannot fit in four 5-bit characters, so both throw.
        Dim daysSinceEpoch As Integer = CInt((createdOn.Date - Epoch).TotalDays)
        If daysSinceEpoch < 0 OrElse daysSinceEpoch > &HFFFFF Then
            Throw New InvalidOperationException("That creation date cannot be stored in a key.")
        End If
        ' Eight bytes give 64 bits, and EncodeBits keeps 60 of them as 12 characters. The key is 4
        ' day + 12 random + 8 tag = 24 characters.
        Dim random(7) As Byte
        RandomNumberGenerator.Fill(random)
        Dim body As String = EncodeDay(daysSinceEpoch) & EncodeBits(random, 60)
        Return body & TagFor(body)
    End Function

    ''' <summary>Strips separators and whitespace, upper-cases.</summary>
    Public Function Normalize(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim sb As New StringBuilder(value.Length)
        ' Upper-casing lets lower-case input match the alphabet. Only spaces and dashes are
        ' dropped, and any other stray character fails the alphabet check later.
        Dim s As String = value.Trim().ToUpperInvariant()
        For i As Integer = 0 To s.Length - 1
            Dim c As Char = s(i)
            If c = " "c OrElse c = "-"c Then Continue For
            sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>True only for well-formed v2 keys (shape + checksum). Date-independent—see IsCurrent / IsExpired.</summary>
    Public Function TryRead(value As String, ByRef created As DateTime, ByRef expires As DateTime) As Boolean
        created = Nothing
        expires = Nothing
        Dim body As String = SignedBody(value)
        If body.Length <> 16 Then Return False
        Dim day As Integer = DecodeDay(body.Substring(0, 4))
        If day < 0 Then Return False
        created = Epoch.AddDays(day)
        ' AddMonths clamps to the month's last day, so a key created on 31 August expires on the
        ' last day of February.
        expires = created.AddMonths(6)
        Return True
    End Function

    ''' <summary>True if the key is well-formed and hasn't expired (date &lt;= 6 months after its mint date).</summary>
    Public Function IsValid(value As String) As Boolean
        Return IsCurrent(value, DateTime.Today)
    End Function

    ''' <summary>True if the key is well-formed and hasn't expired as of <paramref name="today"/>.</summary>
    Public Function IsCurrent(value As String, today As DateTime) As Boolean
        Dim created As DateTime, expires As DateTime
        If Not TryRead(value, created, expires) Then Return False
        ' The key still passes on its expiry day itself.
        Return today.Date <= expires.Date
    End Function

    ''' <summary>True if the key is well-formed but past its 6-month expiry. (Malformed keys are NOT "expired"—they're just invalid.)</summary>
    Public Function IsExpired(value As String) As Boolean
        Dim created As DateTime, expires As DateTime
        If Not TryRead(value, created, expires) Then Return False
        Return DateTime.Today > expires.Date
    End Function

    ' --- internals ---------------------------------------------------------------------------------

    Private Function SignedBody(value As String) As String
        Dim s As String = Normalize(value)
        If s.Length <> 24 Then Return ""
        For Each c As Char In s
            If Alphabet.IndexOf(c) < 0 Then Return ""
        Next
        Dim body As String = s.Substring(0, 16)
        Dim tag As String = s.Substring(16, 8)
        If Not SameText(tag, TagFor(body)) Then Return ""
        Return body
    End Function

    Private Function TagFor(body As String) As String
        Using hmac As New HMACSHA256(Secret())
            ' The "v2|" prefix is part of the signed bytes, so changing it invalidates every
            ' issued key.
            Dim mac As Byte() = hmac.ComputeHash(Encoding.UTF8.GetBytes("v2|" & body))
            Dim tagBytes(4) As Byte
            Array.Copy(mac, tagBytes, 5) ' first 5 bytes -> 8 base32 chars (40 bits)
            Return EncodeBits(tagBytes, 40)
        End Using
    End Function

    Private Function EncodeDay(day As Integer) As String
        Dim chars(3) As Char ' 4 chars * 5 bits = 20 bits
        Dim remaining As Integer = day
        For i As Integer = 3 To 0 Step -1
            ' The most significant 5 bits come first: day 33 (1*32+1) becomes indexes 0,0,1,1,
            ' which is "AABB".
            chars(i) = Alphabet.Chars(remaining And &H1F)
            remaining >>= 5
        Next
        Return New String(chars)
    End Function

    Private Function DecodeDay(text As String) As Integer
        Dim day As Integer = 0
        For Each c As Char In text
            Dim index As Integer = Alphabet.IndexOf(c)
            If index < 0 Then Return -1
            ' Four characters hold at most 20 bits, so the shift cannot overflow.
            day = (day << 5) Or index
        Next
        Return day
    End Function

    Private Function EncodeBits(data As Byte(), bitCount As Integer) As String
        Dim charCount As Integer = bitCount \ 5
        Dim sb As New StringBuilder(charCount)
        Dim acc As Long = 0
        Dim bits As Integer = 0
        Dim emitted As Integer = 0
        For Each b As Byte In data
            acc = (acc << 8) Or b
            bits += 8
            ' Output stops at charCount. With 8 bytes for 60 bits, the last 4 bits are dropped.
            Do While bits >= 5 AndAlso emitted < charCount
                bits -= 5
                Dim index As Integer = CInt((acc >> bits) And &H1F)
                sb.Append(Alphabet.Chars(index))
                emitted += 1
            Loop
            If emitted >= charCount Then Exit For
        Next
        If emitted <> charCount Then Throw New InvalidOperationException("The key could not be encoded.")
        Return sb.ToString()
    End Function

    Private Function SameText(left As String, right As String) As Boolean
        If left Is Nothing OrElse right Is Nothing OrElse left.Length <> right.Length Then Return False
        Dim diff As Integer = 0
        For i As Integer = 0 To left.Length - 1
            ' Every character is visited, so the run time does not depend on where the tags first
            ' differ.
            diff = diff Or (AscW(left(i)) Xor AscW(right(i)))
        Next
        Return diff = 0
    End Function

    Private Function Secret() As Byte()
        ' Shared validation secret.
        Return Encoding.UTF8.GetBytes("SERIAL_KEY_SECRET_PLACEHOLDER")
    End Function

End Module
