''' <summary>
''' Holds a version string and a list of files, each with a path and its SHA-256 hash.
''' </summary>
Public Class Manifest

    Public Property Version As String

    Public Property Files As List(Of ManifestFile)

End Class

Public Class ManifestFile

    Public Property Path As String

    Public Property SHA256 As String

End Class
