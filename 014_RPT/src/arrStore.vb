''' <summary>
''' Holds named inputs in parallel arrays that share one index: arr_store appends an entry's fields
''' under an upper-cased name, arr_fetchType reads them back by name, and arrCnt counts the filled
''' slots.
''' </summary>
Public Class arrStore
 Private tabnames(40) As String
    Public arrCnt As Short
    Public inputTypes(40) As String
    Public inputnames(40) As String
    Private RequiredInputs(40) As Boolean
    Private actbQries(40) As String
    Private inputDescs(40) As String
    Public Function arr_store(ByRef inputname As String, ByRef inputtype As String, ByRef tabname As String, ByRef actbqry As String, ByRef required As Boolean, ByRef inputDesc As String) As Boolean
        Dim icnt As Integer
        For icnt = 0 To arrCnt - 1
            ' Names are kept upper-cased, so a repeat that differs only in case returns False and
            ' stores nothing.
            If inputnames(icnt) = UCase(inputname) Then
                arr_store = False
                Exit Function
            End If
        Next icnt
        ' The entry fills slot arrCnt in every array, e.g. index 2 when two entries exist.
        inputnames(arrCnt) = UCase(inputname)
        inputTypes(arrCnt) = inputtype
        tabnames(arrCnt) = tabname
        actbQries(arrCnt) = actbqry
        RequiredInputs(arrCnt) = required
        inputDescs(arrCnt) = inputDesc
        arrCnt = arrCnt + 1
        arr_store = True
    End Function
    Public Sub arr_fetchType(ByRef inputname As String, ByRef inputtype As String, ByRef tabname As String, ByRef actbqry As String, ByRef Required As Boolean, ByRef inputDesc As String)
        Dim icnt As Integer
        For icnt = 0 To arrCnt - 1
            If inputnames(icnt) = UCase(inputname) Then
                inputtype = inputTypes(icnt)
                tabname = tabnames(icnt)
                actbqry = actbQries(icnt)
                Required = RequiredInputs(icnt)
                inputDesc = inputDescs(icnt)
                Exit Sub
            End If
        Next icnt
        ' When no name matches, inputname becomes "-1" and the other outputs keep the caller's
        ' values.
        inputname = "-1"
    End Sub
End Class
