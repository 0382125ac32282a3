' Holds a recordset in memory and returns single cell values by column name, row key and position.
' The constructor keeps lowercased column names and copies all rows into a column-by-row array.
' getEditData resolves the column, finds the key's first case-insensitive match in the first
' column, and reads relative to that match.
Option Explicit On
Imports System.Web

Public Class TREditVal
    Private editData As Object(,) ' db data for all cells in table.
    Private Function StrNull(ByVal s As Object) As String
        If IsDBNull(s) Then
            Return ""
        Else
            Return CStr(s)
        End If
    End Function
    Public Sub New(ByRef RS1 As ADODB.Recordset)
        Dim i As Integer
        ' One slot for each column of the query.
        ReDim editDataCols(RS1.Fields.Count - 1)
        For i = 0 To RS1.Fields.Count - 1
            ' Names are lowercased so lookups ignore case; a missing name gives -1.
            editDataCols(i) = LCase(RS1.Fields(i).Name)
        Next i
        ' GetRows returns fields by rows, hence editData(column, row).
        editData = CType(RS1.GetRows, Object(,))
    End Sub
    Private editDataCols() As String
    Private Function editdatacolindex(ByRef col As String) As Short
        Dim i As Short
        editdatacolindex = -1
        For i = 0 To UBound(editDataCols)
            If LCase(col) = editDataCols(i) Then
                editdatacolindex = i
                Exit For
            End If
        Next i
    End Function
    Public Function getEditData(ByRef elm As String, ByRef col As String, ByRef rowIndex As Short) As String
        Dim i As Short, j As Short
        Dim res As String = ""
        Try
            i = editdatacolindex(col)
            If i < 0 Then
                res = "1.Error: " & col & " not found."
            ElseIf elm = "" Then
                ' An empty key reads the first row.
                res = StrNull(editData(i, 0))
            Else
                Do
                    If UCase(editData(0, j)) = UCase(elm) Then Exit Do
                    j = CShort(j + 1)
                    If (j > UBound(editData, 2)) Then
                        Exit Do
                    End If
                Loop
                ' rowIndex counts from 1 at the first match. A key first found at row 3 with
                ' rowIndex 2 reads row 4, but only if that row has the same key; otherwise the
                ' result is empty.
                If j + rowIndex - 1 <= UBound(editData, 2) Then
                    If UCase(editData(0, j + rowIndex - 1)) = UCase(elm) Then
                        ' this is the one we want because we already did the first column being the matching element.
                        res = StrNull(editData(i, j + rowIndex - 1))
                    End If
                End If
            End If
            getEditData = res
        Catch ex As Exception

            Throw ex
        End Try
    End Function
End Class
