''' <summary>
''' Holds one version entry: a type number, a version string, and checksums for a zip file and an
''' executable, all set by the constructor.
''' </summary>
Public Class VersionData
    Public Property VType As Integer
    Public Property Version As String
    Public Property CheckSumZip As String
    Public Property CheckSumExe As String
    Public Sub New(VType As Integer, Version As String, CheckSumZip As String, CheckSumExe As String)
        Me.VType = VType
        Me.Version = Version
        Me.CheckSumZip = CheckSumZip
        Me.CheckSumExe = CheckSumExe
    End Sub
End Class
