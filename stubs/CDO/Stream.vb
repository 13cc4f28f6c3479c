' Stand-in for ADODB.Stream of Windows' ADO COM library: only what EternalWeb calls.
Namespace ADODB

    Public Enum SaveOptionsEnum
        adSaveCreateOverWrite = 2
    End Enum

    Public Class Stream
        Private ReadOnly mbytData As Byte()

        Friend Sub New(ByVal bytData As Byte())
            mbytData = bytData
        End Sub

        ' ファイルへ書き出す（既にあれば上書き）
        Public Sub SaveToFile(ByVal FileName As String, ByVal Options As SaveOptionsEnum)
            File.WriteAllBytes(FileName, mbytData)
        End Sub
    End Class

End Namespace
