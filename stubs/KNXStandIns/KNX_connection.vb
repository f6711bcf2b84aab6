' Stand-in for the KNX gateway (KNX_gateway.KNX_connection), a device driver this machine lacks:
' an in-process KNX bus shared by every open connection. It always runs in demo mode: only group
' address 15/7/1 carries telegrams, and only for 5 minutes after open. Like a KNXnet/IP
' interface it has a limited number of tunnels, so an open beyond them is refused.
' Data is raw: the payload bytes as decimal numbers separated by spaces.

Namespace KNX_gateway

    Public Class KNX_connection

        Private Const DemoAddress As String = "15/7/1"
        Private Const DemoMinutes As Integer = 5
        Private Const Tunnels As Integer = 4

        Private Shared ReadOnly groupValues As New Dictionary(Of String, String)
        Private Shared ReadOnly openConnections As New List(Of KNX_connection)

        Private ReadOnly openTime As New Stopwatch

        Public Event Status_event(type As String, data As String)
        Public Event KNX_event(address As String, data As Object)

        Public ReadOnly Property getDemo As Boolean = True

        Public Function open(key As String, family As String, product As String, flag As Boolean) As String
            SyncLock openConnections
                If openConnections.Contains(Me) Then Return "|x|Connection already open"
                If openConnections.Count >= Tunnels Then Return "|x|No more connections: all " & Tunnels & " tunnels of the interface are in use"
                openConnections.Add(Me)
            End SyncLock
            openTime.Restart()
            RaiseEvent Status_event("ConnectionStatus", "Connection Opened OK")
            Return "Connection Opened OK"
        End Function

        Public Function close() As String
            SyncLock openConnections
                If Not openConnections.Remove(Me) Then Return "|x|Connection not open"
            End SyncLock
            RaiseEvent Status_event("ConnectionStatus", "Connection Closed")
            Return "Connection Closed"
        End Function

        Public Function write(address As String, data As String, bits As Boolean) As String
            Dim refusal = Refused(address, data)
            If refusal IsNot Nothing Then Return refusal
            Dim others As KNX_connection()
            SyncLock openConnections
                groupValues(address) = data
                others = openConnections.Where(Function(c) c IsNot Me).ToArray
            End SyncLock
            For Each connection In others
                connection.Deliver(address, data)
            Next
            Return "Telegram sent [" & address & ", " & data & "]"
        End Function

        Public Function read(address As String) As Object
            Dim refusal = Refused(address, "read")
            If refusal IsNot Nothing Then Return refusal
            SyncLock openConnections
                Return If(groupValues.ContainsKey(address), groupValues(address), Nothing)
            End SyncLock
        End Function

        Private Sub Deliver(address As String, data As String)
            RaiseEvent KNX_event(address, data)
        End Sub

        ' The |x| answer for a connection that is not open or a telegram outside demo mode, else Nothing.
        Private Function Refused(address As String, data As String) As String
            SyncLock openConnections
                If Not openConnections.Contains(Me) Then Return "|x|Connection not open; telegram [" & address & ", " & data & "] not sent"
            End SyncLock
            If address <> DemoAddress OrElse openTime.Elapsed.TotalMinutes >= DemoMinutes Then
                Return "|x|Demo mode: bus traffic limited to address '" & DemoAddress & "' for " & DemoMinutes & " minutes; telegram [" & address & ", " & data & "] not sent"
            End If
            Return Nothing
        End Function

    End Class

End Namespace
