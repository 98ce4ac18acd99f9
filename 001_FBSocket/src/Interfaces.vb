' Declares the contracts between parts of the program: a display sink for logged text, a socket
' server that talks to Flash clients and takes in ASP data, and a client that is told of new
' messages and of termination. Connections are named by an ip_port string, and sites group them
' for broadcasts and targeted sends.
Imports System.Net.Sockets

public Interface GUI_Interface

    Sub MyPrint(ByVal ip_port As String, ByVal text As String, _
                ByVal do_play As Boolean, ByVal is_first_line As Boolean, _
                ByVal has_critic_data As Boolean)

End Interface


Public Interface Socket_Connection_Interface

    '------------- Flash communications -------------------------------'

    Sub handle_Flash_New_Connect(ByVal ip_port As String)
    ''' <summary>
    ''' done_wait_for_next is ByRef so the implementation can hand a flag back to whoever calls the
    ''' data handler.
    ''' </summary>
    Sub handle_Flash_Data_Received(ByVal ip_port As String, _
              ByVal msg As String, ByRef done_wait_for_next As Boolean)
    Sub send_a_Message_to_Flash(ByVal soc As Socket, ByVal msg As String)
    ''' <summary>
    ''' This overload finds the target by site and ip_port string rather than by a Socket object.
    ''' </summary>
    Sub send_a_Message_to_Flash(ByVal site As String, _
                          ByVal ip_port As String, ByVal msg As String)
    Sub broadcast_Flash_Message(ByVal site As String, ByVal msg As String)

    '--------------- End of Flash communications ---------------'

    '----------------------- ASP communications --------------------'

    Sub handle_Asp_Data_Received(ByVal data_str As String)

    '------------------ End of ASP communication------------------'

    '------------------Other :-------------------'

    Sub sci_MyPrint(ByVal ip_port As String, ByVal text As String, _
                    ByVal do_play As Boolean, ByVal is_first_line As Boolean, _
                    ByVal has_critic_data As Boolean)

    Function start_IP_Servers() As String
    Sub Close_All_Flash_Sockets(ByVal close_server As Boolean)
    Sub Close_Flash_Connection(ByVal site As String, ByVal ip_port As String)
    ''' <summary>
    ''' add_port defaults to False, so callers get the bare IP unless they also ask for the port.
    ''' </summary>
    Function Get_Socket_IP(ByVal soc As Socket, _
                                Optional ByVal add_port As Boolean = False) As String
    Function get_Soc_by_IP(ByVal ip_port As String) As Socket
    Sub close_Socket(ByVal soc As Socket)
    Sub wait_for_next_Flash_data(ByVal ip_port As String)


End Interface

Public Interface Client_Interface

    Sub New_Message_Received(ByVal ip_port As String, ByVal msg As String)
    Sub Connection_Terminated()

End Interface
