' Checks the current user's access to the menu item named by the mnuid request value:
' openMenuQuery opens RS on that item joined to the user's groups, and each checkmenupermission
' overload returns an empty string on success or an error message otherwise, closing RS either
' way.
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Runtime.CompilerServices
Imports BOSG

Public Module Utils


    Public Function checkmenupermission(ByRef RS As ADODB.Recordset) As String
        Dim smsg As String = ""

        With RS
            openMenuQuery(RS, "MenuItem.I")
            If .EOF Then
                smsg = "NO PERMISSION ON THIS MENU!"
            End If
            .Close()
        End With

        Return smsg

    End Function
    ''' <summary>
    ''' Passes only when the menu's href query carries pchk with the same value as the current
    ''' request; for example, href page.aspx?t=A requires t=A.
    ''' </summary>
    Public Function checkmenupermission(ByRef RS As ADODB.Recordset, ByRef pchk As String) As String
        Dim idx As Integer
        Dim smsg As String = ""

        With RS
            openMenuQuery(RS, "MenuItem.menuhref")
            If .EOF Then
                smsg = "NO PERMISSION ON THIS MENU!"
            Else
                idx = InStr(.Fields(0).Value, "?")
                If idx = 0 Then
                    smsg = "NO PERMISSION ON THIS MENU (Wrong Spec)!"
                Else
                    ' Right keeps the text after the first question mark, so extraction sees only
                    ' the query part.
                    If ExtractQueryParam(Right(.Fields(0).Value, Len(.Fields(0).Value) - idx), pchk) <> System.Web.HttpContext.Current.Request.Item(pchk) Then
                        smsg = "NO PERMISSION ON THIS MENU (2)!"
                    End If
                End If
            End If
            .Close()
        End With

        Return smsg

    End Function

    Private Sub openMenuQuery(ByRef RS As ADODB.Recordset, ByVal columnName As String)
        Dim mnuid As String = If(System.Web.HttpContext.Current.Request("mnuid"), "")
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = RS.ActiveConnection
        cmd.CommandText = "Select " & columnName & " From MD.MenuItem inner Join (" & _
                  "Select menuitem From MD.MenuItem2UserGroup MI2 Inner Join MD.v_U2G U2G On MI2.UserGroup = U2G.G Where U2G.U=" & System.Web.HttpContext.Current.Session("U_ID") & ") UPe On MenuItem.I=UPe.MenuItem " & _
                  "Where MenuItem.C=?"
        ' The size is kept at least 1 so that an absent or empty mnuid still binds as a parameter.
        cmd.Parameters.Append(cmd.CreateParameter("mnuid", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, mnuid.Length), mnuid))
        RS.Open(cmd)
    End Sub

End Module
