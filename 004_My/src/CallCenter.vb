' Keeps the latest incoming call per staff member in a shared table keyed by HashKey of the staff
' ID. CallCenterAddCall stores an unread record and overwrites any earlier one. CallCenterReadCall
' returns the phone and time once, then marks the record read. CallCenterSessionInfo renders all
' records as HTML rows. Every access locks the table.
Imports BosBase.BUtils, BOSL.localsetting

Namespace My
    Partial Friend Class MyApplication
    End Class
End Namespace

Public Module CallCenter
    Private Structure CallCenterRec
        Dim staffID As String
        Dim custTel As String
        Dim callTime As Int64
        Dim isRead As Int16
    End Structure

    Dim CallCenterSessions As New Hashtable

    Public Sub CallCenterAddCall(ByVal staffID As String, ByVal custTel As String)
        Dim sNewKey As String

        Dim e As New CallCenterRec
        e.staffID = staffID
        e.custTel = custTel
        e.callTime = SQLgetDate()
        ' False becomes 0 in the Int16 field, and CallCenterReadCall sets it to 1 once the call is
        ' delivered.
        e.isRead = False

        sNewKey = HashKey(staffID)

        SyncLock CallCenterSessions
            If CallCenterSessions.ContainsKey(sNewKey) Then
                ' A newer call replaces an older unread one, so only the latest call survives.
                CallCenterSessions(sNewKey) = e
            Else
                CallCenterSessions.Add(sNewKey, e)
            End If
        End SyncLock
    End Sub

    Public Sub CallCenterReadCall(ByVal staffID As String, ByRef custTel As String, ByRef callTime As Int64)
        Dim sNewKey As String
        Dim e As CallCenterRec, isSave As Boolean

        ' With nothing unread the caller gets an empty phone number, while callTime keeps the
        ' caller's own value.
        custTel = ""
        sNewKey = HashKey(staffID)

        SyncLock CallCenterSessions
            If CallCenterSessions.ContainsKey(sNewKey) Then
                e = CType(CallCenterSessions.Item(sNewKey), CallCenterRec)
                If e.isRead = False Then
                    isSave = True
                    e.isRead = 1
                    custTel = e.custTel
                    callTime = e.callTime
                End If

                ' The record is a structure, so this unboxed copy must be written back, or the
                ' read flag is lost and the call is returned again.
                If isSave Then
                    CallCenterSessions(sNewKey) = e
                End If
            End If
        End SyncLock
    End Sub

    Public Function CallCenterSessionInfo() As String
        Dim de As DictionaryEntry, e As CallCenterRec
        Dim sRet As String = ""

        SyncLock CallCenterSessions
            For Each de In CallCenterSessions
                e = CType(de.Value, CallCenterRec)
                ' Writes one row per staff member, with isRead shown as 0 or 1.
                sRet &= "<tr><td>" & HttpUtility.HtmlEncode(e.staffID) & _
                    "<td>" & HttpUtility.HtmlEncode(e.custTel) & _
                    "<td>" & DateTimeStrVN(e.callTime) & _
                    "<td>" & e.isRead
            Next de
        End SyncLock

        Return sRet
    End Function
End Module
