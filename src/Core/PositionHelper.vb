' Moves paging and ordering state between a data pump and plain arrays. GrabPositionInfos reads
' one PositionInfo per DataSet table from the pump, and ApplyPositionInfos writes saved values
' back onto the pump's entries by table name. ToJaggedArray and FromJaggedArray convert
' PositionInfo arrays to and from five-string rows, with parse failures falling back to the same
' defaults PositionInfo starts with.
Imports System.Collections.Generic

Namespace Core
Public Class PositionHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The result has one entry per table, in the DataSet's table order, each one what the pump
    ''' returns for that table name.
    ''' </summary>
    Public Shared Function GrabPositionInfos(ByVal pump As IDataPump, ByVal dataSet As DataSet) As PositionInfo()
        Dim positions As New List(Of PositionInfo)
        For Each table As DataTable In dataSet.Tables
            positions.Add(pump.GetPositionInfo(table.TableName))
        Next

        Return positions.ToArray()
    End Function


    ''' <summary>
    ''' TableName is only used for the lookup and is not copied; the four assignments change
    ''' whatever object the pump returned, so they last only if that object is the pump's own
    ''' record.
    ''' </summary>
    Public Shared Sub ApplyPositionInfos(ByVal pump As IDataPump, ByVal positionInfos() As PositionInfo)
        For Each pi As PositionInfo In positionInfos
            Dim info As PositionInfo = pump.GetPositionInfo(pi.TableName)

            info.StartRecord = pi.StartRecord
            info.MaxRecords = pi.MaxRecords
            info.ApproxRecords = pi.ApproxRecords
            info.OrderBy = pi.OrderBy
        Next
    End Sub


    ''' <summary>
    ''' Each row holds TableName, StartRecord, MaxRecords, ApproxRecords and OrderBy in that order,
    ''' e.g. {"Orders", "0", "50", "120", "Name"}; an empty input yields an empty array, since the
    ''' bound is -1.
    ''' </summary>
    Public Shared Function ToJaggedArray(ByVal posInfos() As PositionInfo) As String()()


        Dim result(posInfos.Length - 1)() As String
        For i As Integer = 0 To posInfos.Length - 1
            result(i) = New String() {posInfos(i).TableName, _
                                      posInfos(i).StartRecord.ToString(), _
                                      posInfos(i).MaxRecords.ToString(), _
                                      posInfos(i).ApproxRecords.ToString(), _
                                      posInfos(i).OrderBy}
        Next

        Return result
    End Function

    ''' <summary>
    ''' Any parse failure, including Nothing or text like "abc", returns def instead of throwing.
    ''' </summary>
    Private Shared Function SafeParseInt(ByVal str As String, ByVal def As Integer) As Integer
        Try
            Return Integer.Parse(str)
        Catch
            Return def
        End Try
    End Function


    ''' <summary>
    ''' Rows that do not have exactly five elements are skipped, so the result can be shorter than
    ''' the input; unreadable numbers become -1, -1 and 0, matching PositionInfo's defaults.
    ''' </summary>
    Public Shared Function FromJaggedArray(ByVal jarr()() As String) As PositionInfo()
        Dim result As New List(Of PositionInfo)

        For i As Integer = 0 To jarr.Length - 1
            Dim row() As String = jarr(i)

            If row.Length = 5 Then
                Dim pi As New PositionInfo
                pi.TableName = row(0)
                pi.StartRecord = SafeParseInt(row(1), -1)
                pi.MaxRecords = SafeParseInt(row(2), -1)
                pi.ApproxRecords = SafeParseInt(row(3), 0)
                pi.OrderBy = row(4)

                result.Add(pi)
            End If
        Next

        Return result.ToArray
    End Function

End Class

''' <summary>
''' The field defaults (-1, -1, 0, "") are the same values FromJaggedArray uses when a number cannot
''' be parsed.
''' </summary>
Public Class PositionInfo
    Public Sub New()
    End Sub

    Private m_StartRecord As Integer = -1
    Private m_MaxRecords As Integer = -1
    Private m_ApproxRecords As Integer = 0
    Private m_OrderBy As String = ""
    Private m_TableName As String

    Public Property TableName() As String
        Get
            Return m_TableName
        End Get
        Set(ByVal value As String)
            m_TableName = value
        End Set
    End Property

    Public Property StartRecord() As Integer
        Get
            Return m_StartRecord
        End Get
        Set(ByVal value As Integer)
            m_StartRecord = value
        End Set
    End Property


    Public Property MaxRecords() As Integer
        Get
            Return m_MaxRecords
        End Get
        Set(ByVal value As Integer)
            m_MaxRecords = value
        End Set
    End Property


    Public Property ApproxRecords() As Integer
        Get
            Return m_ApproxRecords
        End Get
        Set(ByVal value As Integer)
            m_ApproxRecords = value
        End Set
    End Property

    Public Property OrderBy() As String
        Get
            Return m_OrderBy
        End Get
        Set(ByVal value As String)
            m_OrderBy = value
        End Set
    End Property


End Class
End Namespace
