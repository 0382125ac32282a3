' Keeps one session record per pump ID in a shared Hashtable, holding a session ID, an IP address
' and a status code. Overwriting a record sets its status to 1, ending it sets -1, and the status
' check compares a caller's session ID with the stored one.
Option Explicit On
Imports System
Imports System.Collections

Public Module S3session

    Private Structure S3PumpSessionRec
        Dim SessionID As String
        Dim status As Integer
        Dim IPAddress As String
    End Structure

    Dim S3PumpSessions As New System.Collections.Hashtable

    Sub S3PumpSessionOverWrite(ByRef PumpID As Integer, ByRef SessionID As String, ByRef IPAddress As String)

        Dim Rec As S3PumpSessionRec

        Rec.SessionID = SessionID
        Rec.status = 1
        Rec.IPAddress = IPAddress

        If S3PumpSessions.ContainsKey(PumpID) Then
            S3PumpSessions.Item(PumpID) = Rec
        Else
            S3PumpSessions.Add(PumpID, Rec)
        End If


    End Sub

    ''' <summary>
    ''' Gives -2 for an unknown pump, 0 when the session ID matches, and otherwise the stored
    ''' status, such as 1 if another session holds the pump.
    ''' </summary>
    Function S3PumpSessionStatus(ByRef PumpID As Integer, ByVal SessionID As String) As Integer

        Dim rec As S3PumpSessionRec

        If S3PumpSessions.ContainsKey(PumpID) Then
            rec = CType(S3PumpSessions.Item(PumpID), S3PumpSessionRec)
            If rec.SessionID <> SessionID Then
                Return rec.status
            End If
        Else
            Return -2
        End If

        Return 0

    End Function

    Sub S3PumpSessionEnd(ByRef PumpID As Integer)
        Dim rec As S3PumpSessionRec
        If S3PumpSessions.ContainsKey(PumpID) Then
            rec = CType(S3PumpSessions.Item(PumpID), S3PumpSessionRec)
            rec.status = -1
            ' The structure was copied out of the table, so the edit must be stored back.
            S3PumpSessions.Item(PumpID) = rec
        End If
    End Sub

    Sub S3PumpSessionEndAll()

        Dim ts(1000) As Object
        Dim i As Integer
        Dim DE As DictionaryEntry
        ' Keys are gathered first because removing entries during enumeration would fail.
        For Each DE In S3PumpSessions
            ts(i) = DE.Key
            i = i + 1
        Next
        For n As Integer = 0 To i - 1
            Try
                S3PumpSessions.Remove(ts(n))
            Catch
            End Try
        Next n

    End Sub

    Function S3PumpSessionInfo() As String

        Dim parm As String = ""
        Dim DE As DictionaryEntry
        Dim rec As S3PumpSessionRec

        For Each DE In S3PumpSessions
            rec = CType(DE.Value, S3PumpSessionRec)
            ' Builds one table row per pump, with cells for pump ID, session, IP and status.
            parm &= "<tr><td>" & DE.Key & "<td>" & rec.SessionID & "<td>" & rec.IPAddress & "<td>" & rec.status
        Next

        Return parm

    End Function

End Module
