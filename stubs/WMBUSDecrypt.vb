Imports System.Security.Cryptography

''' <summary>
''' Stand-in for the meter maker's MaddalenaAmr library, which no registry serves. It decrypts
''' wireless M-Bus blocks of mode 5 (EN 13757-4): AES-128 in CBC mode, no padding. It knows no
''' keys of its own.
''' </summary>
Public Class WMBUSDecrypt

    ''' <summary>
    ''' Tries each key in turn and returns the first plaintext that opens with 2F 2F, else the
    ''' last one. Returns Nothing without a key list. A_Field holds the ID bytes reversed.
    ''' </summary>
    Public Shared Function decryptBlock(A_Field As Byte(), M_Field As Byte(), GenerationField As Byte, MediumField As Byte,
                                        Count As Byte, block As Byte(), Optional keys As List(Of Byte()) = Nothing) As Byte()
        If keys Is Nothing OrElse keys.Count = 0 Then Return Nothing

        Dim iv As New List(Of Byte)(M_Field)
        iv.AddRange(A_Field.Reverse())
        iv.Add(GenerationField)
        iv.Add(MediumField)
        iv.AddRange(Enumerable.Repeat(Count, 8))

        Dim plain As Byte() = Nothing
        For Each key As Byte() In keys
            Using aes As Aes = Aes.Create()
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.None
                Using dec As ICryptoTransform = aes.CreateDecryptor(key, iv.ToArray())
                    plain = dec.TransformFinalBlock(block, 0, block.Length)
                End Using
            End Using
            If plain(0) = &H2F AndAlso plain(1) = &H2F Then Exit For
        Next
        Return plain
    End Function

End Class
