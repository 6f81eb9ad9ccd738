' Computes a file's SHA-256 digest as lowercase hex by reading it through a stream.
Imports System.IO
Imports System.Security.Cryptography

Public Class FileHelper

    Public Shared Function CalculateSHA256(filePath As String) As String

        Using stream As FileStream = File.OpenRead(filePath)
            Using sha As SHA256 = SHA256.Create()
                ' BitConverter gives dashed uppercase pairs such as "0A-FF"; removing the dashes
                ' and lowercasing turns that into "0aff".
                Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using

    End Function

End Class
