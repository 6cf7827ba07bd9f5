' Appends debug output lines to a file named at construction; the parameterless constructor uses a
' fixed default path, and overwrite deletes any existing file first.
Namespace Diagnostics
Public Class FileOutputMethod
    Implements IDebugOutputMethod


    Private m_FileName As String


    Public Sub New(ByVal fileName As String, Optional ByVal overwrite As Boolean = False)
        m_FileName = fileName

        '
        ' delete the file if it is to be overwritten.
        '
        If overwrite AndAlso IO.File.Exists(m_FileName) Then
            IO.File.Delete(m_FileName)
        End If
    End Sub


    Public Sub New()
        Me.New("c:\entlog.txt")
    End Sub


    Public Sub WriteLine(ByVal line As String) Implements IDebugOutputMethod.WriteLine
        ' The file is opened in append mode for each line and closed in Finally, so no handle
        ' stays open between calls.
        Dim sw As New IO.StreamWriter(m_FileName, True)
        Try
            sw.WriteLine(line)
        Finally
            sw.Close()
        End Try
    End Sub

End Class
End Namespace
