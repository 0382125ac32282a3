''' <summary>
''' Rows of a query read into memory over a recordset's connection, so that the recordset is free
''' again for other statements while the rows are read. Columns and rows count from 0; colCount and
''' rowCount are the last column's and the last row's index, rowPointer the current row's.
''' </summary>
Public Class DBReaderBase
    Protected RS As ADODB.Recordset
    Private names() As String = New String() {}
    Private rows(,) As Object = New Object(-1, -1) {}
    Private lastRow As Integer = -1
    Private pointer As Integer

    ' Results kept by OpenCache: key and statement, to when they were read, names, rows, last row.
    Private Shared cache As New Dictionary(Of String, Object())

    ''' <summary>Reads every row of sql.</summary>
    Public Sub Open(ByVal sql As String)
        Open(sql, Integer.MaxValue)
    End Sub

    ''' <summary>Reads the first maxRows rows of sql.</summary>
    Public Sub Open(ByVal sql As String, ByVal maxRows As Int32)
        RS.Open(sql)
        ReDim names(RS.Fields.Count - 1)
        For i As Integer = 0 To UBound(names)
            names(i) = RS.Fields(i).Name
        Next
        Dim buf As New List(Of Object())
        While Not RS.EOF AndAlso buf.Count < maxRows
            Dim r(UBound(names)) As Object
            For i As Integer = 0 To UBound(names)
                r(i) = RS.Fields(i).Value
            Next
            buf.Add(r)
            RS.MoveNext()
        End While
        RS.Close()
        ReDim rows(UBound(names), Math.Max(buf.Count, 1) - 1)
        For j As Integer = 0 To buf.Count - 1
            For i As Integer = 0 To UBound(names)
                rows(i, j) = buf(j)(i)
            Next
        Next
        lastRow = buf.Count - 1
        pointer = 0
    End Sub

    ''' <summary>
    ''' Open, answered from the rows read for the same key and statement less than expSec seconds
    ''' ago when useCache is on.
    ''' </summary>
    Public Sub OpenCache(ByVal sql As String, ByVal expSec As Integer, ByVal key As String, ByVal title As String, ByVal useCache As Boolean)
        Dim k As String = key & vbLf & sql, hit As Object() = Nothing
        SyncLock cache
            If useCache AndAlso expSec > 0 AndAlso cache.TryGetValue(k, hit) AndAlso CDate(hit(0)).AddSeconds(expSec) > Now Then
                names = hit(1) : rows = CType(hit(2), Object(,)).Clone() : lastRow = hit(3) : pointer = 0
                Return
            End If
        End SyncLock
        Open(sql)
        If expSec > 0 Then
            SyncLock cache
                cache(k) = New Object() {Now, names, rows.Clone(), lastRow}
            End SyncLock
        End If
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return pointer > lastRow
        End Get
    End Property

    Public Sub MoveNext()
        pointer += 1
    End Sub

    ''' <summary>Moves n rows on from the current one.</summary>
    Public Sub Move(ByVal n As Int32)
        pointer += n
    End Sub

    ''' <summary>The current row's column, by name or by index (a number, also as text).</summary>
    Public Function rsvalue(ByVal col As Object) As Object
        Return rows(ColIndex(col), pointer)
    End Function

    ''' <summary>Any row's column.</summary>
    Public Function rsvalue(ByVal row As Integer, ByVal col As Object) As Object
        Return rows(ColIndex(col), row)
    End Function

    Public Function get_rsvalue(ByVal col As Object) As Object
        Return rsvalue(col)
    End Function

    Public ReadOnly Property rowPointer As Integer
        Get
            Return pointer
        End Get
    End Property

    Public ReadOnly Property colCount As Integer
        Get
            Return UBound(names)
        End Get
    End Property

    ''' <summary>The last row's index; lowering it drops the rows after it.</summary>
    Public Property rowCount As Integer
        Get
            Return lastRow
        End Get
        Set(ByVal value As Integer)
            lastRow = value
        End Set
    End Property

    ''' <summary>Hands out the rows as (column, row); changes to them are the reader's rows.</summary>
    Public Sub borrowrows(ByRef arr(,) As Object)
        arr = rows
    End Sub

    Public ReadOnly Property Name(ByVal i As Integer) As String
        Get
            Return names(i)
        End Get
    End Property

    Private Function ColIndex(ByVal col As Object) As Integer
        If TypeOf col Is String AndAlso Not IsNumeric(col) Then
            For i As Integer = 0 To UBound(names)
                If String.Equals(names(i), col, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException("No column " & col)
        End If
        Return CInt(col)
    End Function
End Class

''' <summary>A reader over the given recordset's connection (n, the caller's page size, does not limit Open).</summary>
Public Class DBGet
    Inherits DBReaderBase

    Public Sub New(ByVal iRS As Object, ByVal n As Integer)
        RS = iRS
    End Sub
End Class
