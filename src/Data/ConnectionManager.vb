' Gives each thread its own SqlConnection, kept in a thread data slot that is allocated on first
' use. Connection creates the thread's connection lazily from the configured connection string.
' EnsureConnectionOpen and EnsureConnectionClosed change the state of that same per-thread
' connection only when needed.
Imports System.Data.SqlClient


Namespace Data
Public Class ConnectionManager


    '
    ' Thread-bound connection
    '
    Private Shared s_ConnectionSlot As LocalDataStoreSlot = Nothing

    Private Sub New()

    End Sub


    Public Shared ReadOnly Property Connection() As SqlConnection
        Get

            If s_ConnectionSlot Is Nothing Then
                ' If two threads race here, CompareExchange keeps only the first slot stored and
                ' the other allocated slot is dropped, so all threads share one slot.
                System.Threading.Interlocked.CompareExchange(s_ConnectionSlot, System.Threading.Thread.AllocateDataSlot(), Nothing)
            End If

            Dim con As SqlConnection = CType(System.Threading.Thread.GetData(s_ConnectionSlot), SqlConnection)
            '
            ' create the connection object if no connection exists
            '
            If con Is Nothing Then

                ' A connection is created only once per thread; later reads on that thread return
                ' the stored object.
                Dim connectionString As String = EnterpriseCommon.Configuration.ConfigSettings.ConnectionString


                '
                ' Fire a warning if no connection string is present.
                '
                If Not (connectionString Is Nothing) Then

                    con = New SqlConnection(connectionString)
                    System.Threading.Thread.SetData(s_ConnectionSlot, con)
                Else
                    ' Nothing is stored in this branch, so the next access retries the lookup, and
                    ' this call returns Nothing.
                    EnterpriseCommon.Diagnostics.Diag.Fail("Connection string not specified")
                End If

            End If

            Return con
        End Get
    End Property


    Public Shared Sub EnsureConnectionOpen()
        ' Open is called only when the state is not Open, and Close below only when it is not
        ' Closed, so repeated calls do nothing.
        If (Connection.State <> ConnectionState.Open) Then
            Connection.Open()
        End If
    End Sub


    Public Shared Sub EnsureConnectionClosed()
        If (Connection.State <> ConnectionState.Closed) Then
            Connection.Close()
        End If
    End Sub


End Class
End Namespace
