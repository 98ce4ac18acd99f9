Imports FB_Socket
Imports System.Xml

Partial Public Class Router_Socket_Server

    ''' <summary>
    ''' What arrived on a connection, wrapper root taken off: each element goes to handle_xml. No
    ''' text is the connection's end: a visitor's manager is told and the visitor leaves its site, a
    ''' manager's end disconnects its site, and the connection is not read again.
    ''' </summary>
    Private Sub handle_single_Flash_Data_Received(ByVal ip_port As String, ByVal text As String, ByRef done_wait_for_next As Boolean)
        If text <> "" Then
            Dim xml_doc As New XmlDocument
            xml_doc.LoadXml("<root>" & text & "</root>")
            For Each e As XmlElement In xml_doc.DocumentElement.ChildNodes
                handle_xml(e, ip_port)
            Next
            Return
        End If

        done_wait_for_next = True
        Dim mrc As Manager_Router_Connection = get_mrc_by_IP(ip_port)
        If mrc IsNot Nothing Then
            MySimplePrint("Manager of " & mrc.site & " disconnected.", True)
            Disconnect_Site(mrc)
            Return
        End If
        mrc = get_mrc_by_client_IP(ip_port)
        Close_Flash_Connection(Nothing, ip_port)
        If mrc Is Nothing Then Return
        mrc.clients_ip_port_ht.Remove(ip_port)
        _send_a_Message_to_Manager(mrc.site, "<ROUTER_Message Type=""FLASH_CONNECTION_TERMINATED"" IP_PORT=""" & ip_port & """ reason=""client-disconnected""/>")
        Threading.Interlocked.Decrement(nSessions)
        _Update_nSessions(nSessions)
    End Sub

    ''' <summary>The site's ASP message goes to the site's manager, or is printed and dropped.</summary>
    Public Sub handle_Asp_Data_Received(ByVal data_str As String) Implements Socket_Connection_Interface.handle_Asp_Data_Received
        Dim site As String
        Try
            Dim xml_doc As New XmlDocument
            xml_doc.LoadXml(data_str)
            site = xml_doc.DocumentElement.GetAttribute("Site")
        Catch ex As Exception
            MySimplePrint("Warning: got invalid ASP msg: " & data_str, True)
            Return
        End Try
        Dim error_string As String = _send_a_Message_to_Manager(site, "<ROUTER_Message Type=""ASP_DATA"">" & data_str & "</ROUTER_Message>")
        If error_string IsNot Nothing Then
            MySimplePrint("ASP msg dropped, " & error_string & ": " & data_str, True)
        End If
    End Sub

    Private Sub _Update_nManagers(ByVal n As Integer)
        rsf.BeginInvoke(New InvokeDelegateSet_Update_nManagers(AddressOf rsf.Update_nManagers), n)
    End Sub

    Private Sub _Update_nSessions(ByVal n As Integer)
        rsf.BeginInvoke(New InvokeDelegateUpdate_nSessions(AddressOf rsf.Update_nSessions), n)
    End Sub

End Class
