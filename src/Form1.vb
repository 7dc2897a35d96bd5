''' <summary>
''' Runs a TCP chat server that pairs waiting clients with operators and relays XML-framed messages
''' between them, keeping all session state inside the form. A background thread accepts sockets,
''' and each socket gets a reader thread that waits for data and then uses Invoke to run New_Client
''' on the window's thread, which reads one packet and passes it to BuildString. BuildString picks
''' the packet's element texts by position and branches on the Key text to register clients or
''' operators, route messages, or resend what a peer missed. User_List, Operator_List, mess_list and
''' mess_list_operators are arrays indexed by the numeric ids the server hands out and grown with
''' ReDim Preserve; the two timer handlers that ping peers and drop idle ones read the same arrays.
''' Form1_Load must prepare the arrays and database before the listening thread starts, and
''' Form1_Closing notifies peers before it closes sockets and the database.
''' </summary>
Public Class Form1
    Private Const const_count_operators As Integer = 20

    ''' <summary>
    ''' One entry per client, stored at the index handed out as the client id on its first
    ''' Client_Session packet, so User_List(n) and mess_list(n) describe the same client.
    ''' Session_State holds "connected" or "disconnected", and an empty value marks a slot never
    ''' filled, which the list-building loops skip. id_operator is the Operator_List index of the
    ''' operator the client was assigned to.
    ''' </summary>
    Structure Clients
        Dim obj_Client As System.Net.Sockets.TcpClient ' object to store information about each element.
        Dim Session_State As String ' Variable to store Session State of each element
        Dim Client_Name As String
        Dim id_operator As Integer
        ''' <summary>
        ''' Assigned Date.Now, which is converted to a String here; Chk_Last_Conec converts it back
        ''' to a Date and treats more than 3 minutes since this value as idle.
        ''' </summary>
        Dim Time_Conexion As String ' Variable to Control unused connections of clients.
        ''' <summary>
        ''' Reset to 0 when the client first connects, and later set from packet slot 10 by a
        ''' non-first Operator_Win_Session packet when that value is above 0.
        ''' </summary>
        Dim id_lastmess_oper As Integer
    End Structure


    Structure Operators
        Dim obj_Client As System.Net.Sockets.TcpClient ' object to store 
        Dim Session_State As String ' Variable to store
        Dim Operator_Name As String
        Dim count_clients As Integer
        Dim ID_operator As Integer
        Dim user_option As String
        ''' <summary>
        ''' Refreshed by Operator_RecieveTimeOut and by web operator session packets; Chk_Last_Conec
        ''' drops the web operator once more than 3 minutes have passed since this value.
        ''' </summary>
        Dim Last_Contact As String ' Variable to Control div from the last 
        ''' <summary>
        ''' Taken from packet slot 3 at a windows login and compared case-insensitively with earlier
        ''' entries to find a previous session of the same operator.
        ''' </summary>
        Dim password As String
    End Structure
    ''' <summary>
    ''' Used with Invoke and BeginInvoke so that UpdateStatus and New_Client run on the window's
    ''' thread, where the list boxes and the shared lists are used.
    ''' </summary>
    Delegate Sub StatusInvoker(ByVal t As String)
    Delegate Sub ClientInvoker(ByVal client As System.Net.Sockets.TcpClient)
    'Variables :
    Dim TimerChkConnection_Interval As Integer = 240000
    ''' <summary>
    ''' Both intervals are in milliseconds: the keepalive timer ticks every 600000 ms (10 minutes)
    ''' and the idle check every 240000 ms (4 minutes). Form1_Load copies them into the timers.
    ''' </summary>
    Dim TimerSessionTimeOut_Interval As Integer = 600000
    Dim Port As Integer = 9012 'Variable to store port of Listener.
    ''' <summary>
    ''' Highest operator index handed out. Each "First" Operator_Session or Operator_Win_Session
    ''' packet adds one and nothing lowers it, so Operator_List is sized to at least id_lastoperator
    ''' + 1 and the assignment loop up to this value covers every login so far.
    ''' </summary>
    Dim id_lastoperator As Integer = 0
    Dim total_count_clients As Integer = 0
    Dim UDA As New UDALib.UDataAccess
    ''' <summary>
    ''' A field rather than a local, so it keeps its value between packets: BuildString overwrites
    ''' it only when packet slot 2 is non-empty, and otherwise the id from an earlier packet is the
    ''' one used to index User_List.
    ''' </summary>
    Dim ID_User As Long
    Dim Operator_Client As System.Net.Sockets.TcpClient '  object to store operator object Client
    ''' <summary>
    ''' Last client id handed out. It is incremented before use under SyncLock "ID_LastClient", so
    ''' the first client gets 1.
    ''' </summary>
    Dim ID_LastClient As Integer = 0
    Dim operator_chat As Boolean = False
    Dim chat_client As Integer = 0
    Dim user_option As String = "Todos los clientes"

    Dim ConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\chat\Chat.mdb;Persist Security Info=False"

    ''' <summary>
    ''' Socket of the packet being handled. New_Client sets it just before BuildString runs, and the
    ''' handlers copy it into User_List or Operator_List to bind that peer to its current
    ''' connection.
    ''' </summary>
    Dim mobjClient As System.Net.Sockets.TcpClient ' Object to store data about clients.
    Dim mobjText As New System.Text.StringBuilder ' Obj to read the texts of clients.
    Dim mobjListener As System.Net.Sockets.TcpListener ' Obj to Monitor the requests of clients .
    ''' <summary>
    ''' Runs Listen; the thread is created with the form but started only at the end of Form1_Load.
    ''' </summary>
    Dim mobjThread As New System.Threading.Thread(AddressOf Listen) ' Obj to run a thread.
    Dim count_lack_mess As Integer
    Dim Obj_Tcp As System.Net.Sockets.TcpClient ' Object to store data about tcp clients.
    Dim Next_Client As Boolean = True ' Variable to know if a client is waiting to be online.
    ''' <summary>
    ''' Check_Queue takes its next socket from here; Dequeue on an empty Queue throws
    ''' InvalidOperationException.
    ''' </summary>
    Dim Queue_tcp As New Queue ' Object to store a queue of the waiting tcp clients.
    Dim Obj_Stream As System.IO.Stream ' Object to store Four specific stream type objects ( NetworkStream  ,  SSLStream,  BufferedStream )
    ''' <summary>
    ''' Starts in windows mode and becomes "web_operator" at the first Operator_Session packet.
    ''' Client_Consult, Chk_Last_Conec, SessionTimeOut and Form1_Closing choose their behaviour from
    ''' this value.
    ''' </summary>
    Dim operator_class As String = "win_operator"  ' Variable that contains the class of operator to know if it operator web or operator windows     
    Dim total_messages As Long
    Dim text_mess_send As String
    ''' <summary>
    ''' Both arrays start with two slots (0 and 1) in Form1_Load and grow with ReDim Preserve as ids
    ''' are handed out. Registration hands out ids from 1 upwards, so slot 0 is not filled by it.
    ''' </summary>
    Dim Operator_List() As Operators ' object array for the information of operators
    Dim User_List() As Clients ' object array for the information of clients.
    ' the variables to store the messages.
    Structure messages
        ''' <summary>
        ''' Per-client replay log: mess holds entries of the form "/n: text/" appended by
        ''' ID_LastMessServer, with n running 1, 2, 3 and so on for that client.
        ''' </summary>
        Dim mess As String
        Dim id_client As Long
        Dim id_operator As Long
        ''' <summary>
        ''' Set from packet slot 14 when a reconnecting client's body contains "send_id"; a value
        ''' below id_LastMessSend makes Client_Session resend the missing entries as a Lack_Mess
        ''' packet.
        ''' </summary>
        Dim id_LastMessReceive As Long ' Variable that contains the last message received by server.
        ''' <summary>
        ''' Running message count for this client, raised by one per message logged in
        ''' ID_LastMessServer.
        ''' </summary>
        Dim id_LastMessSend As Long ' Variable that contains the last message sended by server.
    End Structure
    ''' <summary>
    ''' Parallel to User_List: entry n is the log for client n, and the two arrays are resized
    ''' together.
    ''' </summary>
    Private mess_list() As messages
    'the variables to store the messages of the operator
    Structure messages_operator
        ''' <summary>
        ''' Replay log for the web operator, with entries "/n:clientId: text/" appended by
        ''' ID_LastMessServer_Oper, so each resent line still names the client it came from.
        ''' </summary>
        Dim mess As String 'Variable to contains the message.
        Dim id_LastMessReceive As Long ' Variable that contains the last message received by server.
        Dim id_LastMessSend As Long ' Variable that contains the last message sended by server.
    End Structure
    ''' <summary>
    ''' A bound of 2 gives slots 0 to 2; every use here goes through slot 1, the web operator's
    ''' slot.
    ''' </summary>
    Private mess_list_operators(2) As messages_operator

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' WinForms needs the single-threaded apartment; Application.Run shows the form and runs the
    ''' message loop until it closes.
    ''' </summary>
    <System.STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New Form1)
    End Sub

    ''' <summary>
    ''' Prepares everything the packet handlers index before any packet can arrive: the database is
    ''' opened, the three arrays get their first two slots, the timer intervals are set, the client
    ''' and message tables are emptied and the web operator row is reset. Only then is the listening
    ''' thread started.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GetConnStr()
        UDA.Open(ConnectionString)
        ' ReDim Preserve with a bound of 1 gives a two-element array, so index 1 exists before
        ' anyone registers; the web operator writes Operator_List(1) directly.
        ReDim Preserve User_List(1)
        ReDim Preserve mess_list(1)
        ReDim Preserve Operator_List(1)
        TimerSessionTimeOut.Interval = TimerSessionTimeOut_Interval ' Cost the interval inside the timer to the interval entered by parameter.
        ' With the check every 4 minutes and an idle limit of 3 minutes, an idle client is dropped
        ' between 3 and 7 minutes after its last contact.
        TimerChkConnection.Interval = TimerChkConnection_Interval

        'borrra las tablas (clientes - messages)
        DeleteTblClientes("loadclientes")
        ' The clientes and messages tables are emptied at startup, in line with the in-memory
        ' lists, which restart empty and hand out ids from 1 again.
        DeleteTblmessages("loadmessages")

        'Actualiza la tabla (operators)
        UpdateTbloperatorsweb("loadoperatorsweb")
        ' Starting the thread last means no packet reaches BuildString before the arrays above
        ' exist.
        mobjThread.Start()

    End Sub
    ''' <summary>
    ''' TcpListener(Port) binds the port on every local address. Exceptions from a single pass are
    ''' swallowed, so one failed accept does not end the loop.
    ''' </summary>
    Private Sub Listen() ' Listen a client connections.
        mobjListener = New System.Net.Sockets.TcpListener(Port) ' Start the listener
        mobjListener.Start()
        UpdateStatus("listen")
        Do
            Try
                Do_Listen(mobjListener)
            Catch
            End Try
        Loop
    End Sub
    ''' <summary>
    ''' Accepts one socket per call and hands it to its own background reader thread, so waiting for
    ''' that peer's first packet happens off the accept loop.
    ''' </summary>
    Private Sub Do_Listen(ByVal mobjlistener As System.Net.Sockets.TcpListener)
        Try
            Dim reader As New System.Threading.Thread(AddressOf Wait_Packet) ' A peer that sends nothing yet holds only its own thread.
            reader.IsBackground = True
            ' AcceptTcpClient blocks until a peer connects; as a background thread, the reader
            ' does not keep the process alive once the form closes.
            reader.Start(mobjlistener.AcceptTcpClient())
            ' Join returns after at most 1000 ms, so a peer that stays silent delays the next
            ' accept by one second but does not stop it.
            reader.Join(1000) ' Packets that come at once are still taken in the order they connected.
            ' Invoke waits until the window's thread has run UpdateStatus, so the log line is
            ' added before the next accept.
            Me.Invoke(New StatusInvoker(AddressOf Me.UpdateStatus), New Object() {"New connection"})
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The parameter is typed Object because Thread.Start passes one; the Client and Poll members
    ''' are resolved late at run time. Exceptions, for example from a form already closed, are
    ''' swallowed and end only this reader.
    ''' </summary>
    Private Sub Wait_Packet(ByVal client As Object)
        Try
            client.Client.Poll(-1, System.Net.Sockets.SelectMode.SelectRead) ' Wait for the packet, or the close.
            Me.Invoke(New ClientInvoker(AddressOf New_Client), New Object() {client}) ' Put the client into the object, on the window's thread as the timers.
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Hands on one queued socket only while Next_Client is True, flipping it to False first;
    ''' New_Client sets it back to True after a non-empty packet, so at most one queued socket is
    ''' handed on per packet handled.
    ''' </summary>
    Private Sub Check_Queue(ByVal Obj_Tcp As System.Net.Sockets.TcpClient) '  Check if the last thread was finished so the below client can join
        ' SyncLock on a string literal locks the interned string instance, so every SyncLock on
        ' the same text anywhere in the process, including the one in New_Client, shares this
        ' lock.
        SyncLock "Next_Client" ' Lock the change in the variable  (Next_Client) the value inside the area of the lock.
            If Next_Client = True Then
                Next_Client = False

                New_Client(Queue_tcp.Dequeue) ' Extract from Queue
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads a single packet from the socket and parses it. One Read call supplies the whole
    ''' packet, so BuildString sees only the bytes that call returned; mobjClient and Obj_Stream are
    ''' overwritten for each packet.
    ''' </summary>
    Public Sub New_Client(ByVal client As System.Net.Sockets.TcpClient)
        ' A VB array bound is inclusive, so a receive buffer size of 8192 gives 8193 bytes.
        Dim Bytes(client.ReceiveBufferSize) As Byte ' To store the length of the packet.
        mobjClient = client ' Put the object client inside the var. which contains the object which contains the data of the new client (client information)
        Obj_Stream = mobjClient.GetStream() ' Put the net stream inside the variable. Gets the underlying stream of data. 
        Dim count As Integer = Obj_Stream.Read(Bytes, 0, Bytes.Length) ' Read Bytes
        ' A Read of 0 bytes means the peer closed the connection (Poll also wakes on close), so
        ' nothing is parsed and Next_Client is left as it was.
        If count >= 1 Then


            BuildString(Bytes, 0, count) ' Where the message which it will include is created
            SyncLock "Next_Client"
                Next_Client = True 'We indicate that a client is waiting
            End SyncLock


        End If
    End Sub 'New_Client 
    ''' <summary>
    ''' Off the window's thread it re-posts itself with BeginInvoke and returns without waiting; on
    ''' that thread it appends the line and selects it, which scrolls the list to the newest entry.
    ''' Errors while adding are swallowed.
    ''' </summary>
    Private Sub UpdateStatus(ByVal t As String) ' It adds a new chain of text to the ListBox name LstStatus
        If lstStatus.InvokeRequired Then
            lstStatus.BeginInvoke(New StatusInvoker(AddressOf Me.UpdateStatus), New Object() {t})
            Return
        End If
        Try
            lstStatus.Items.Add(t)
            lstStatus.SetSelected(lstStatus.Items.Count - 1, True)
        Catch ex As Exception
        End Try
    End Sub
    'Convert Packet information of bytes to chain.
    Private Sub BuildString(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer)
        ' Turns one packet into actions: the bytes are decoded as UTF-8 and logged, element texts
        ' are copied into packet_items by position, the numeric slots are converted, and the Key
        ' text selects a branch. If parsing throws part way, the values already read are kept and
        ' the Select still runs; if key_mess was not reached it stays Nothing and matches no Case.
        Dim text_mess As String
        Dim opt_mess As String
        Dim id_mess As Long = 0
        ' variables that contains the different elements or tags to decompose the xml.
        Dim id_last_mess_receive_operator As Integer
        Dim id_client As String
        Dim user_client_name As String
        Dim operator_client_name As String
        Dim key_mess As String
        Dim type_user As String
        Dim id_operator As Integer
        Dim id_operator_mess As Integer
        Dim id_lastmess_server As Long
        Dim user_option_mess As String
        Dim last_mess_send_oppc As Long
        ' Fifteen slots, 0 to 14: 0 body, 1 user name, 2 user id, 3 operator name or password or
        ' target operator, 4 client id, 6 user option, 7 message operator, 8 message id, 9 option,
        ' 10 operator's last received id, 11 key, 12 operator id, 13 user type, 14 last received
        ' id. Slot 5 is not read, and a packet with more elements throws IndexOutOfRangeException
        ' into the Catch.
        Dim packet_items(14) As String
        Dim index As Integer = 0 ' variable to create a index to access to the array.

        ' UTF-8 matches the encoding StreamWriter uses by default in Send, so packets this server
        ' writes decode the same way here.
        Dim LineReceived As String = System.Text.Encoding.UTF8.GetString(Bytes, offset, count)
        UpdateStatus("LineReceived: " & LineReceived)
        Dim stringReader As New System.IO.StringReader(LineReceived) ' Obj to read the packets in the format of xml (one to one knot)
        Dim xmlr As New System.Xml.XmlTextReader(stringReader)
        ' A DTD in the packet is skipped rather than processed.
        xmlr.DtdProcessing = System.Xml.DtdProcessing.Ignore
        Try
            ' while which reads every one of the nodulos of the xml package and subtitutes by chain in the array for his later treatment
            While xmlr.Read()
                ' On the first pass IsStartElement moves past the XML declaration to the root
                ' element and Read steps into it, so the first child's text lands in slot 0; later
                ' passes each take one element's text. The slot follows the element's position in
                ' the packet, not its tag name, so senders must keep the element order used by the
                ' packets built in this file.
                If xmlr.IsStartElement() Then
                    xmlr.Read()
                    packet_items(index) = xmlr.ReadString
                End If
                index += 1
            End While
            'Asign every one of the data found into the Packet its respective variable. 
            text_mess = packet_items(0)
            user_client_name = packet_items(1)
            ' Non-empty slots are converted to numbers by implicit String conversion; a
            ' non-numeric value throws and jumps to the Catch, leaving the later variables unset.
            ' Only slot 7 is checked with IsNumeric first.
            If packet_items(2) <> "" Then
                ID_User = packet_items(2)
            End If
            operator_client_name = packet_items(3)
            If packet_items(4) <> "" Then
                id_client = packet_items(4)
            End If
            user_option_mess = packet_items(6)
            If packet_items(7) <> "" Then
                If IsNumeric(packet_items(7)) Then
                    id_operator_mess = packet_items(7)
                End If
            End If
            If packet_items(8) <> "" Then
                id_mess = packet_items(8)
            End If
            opt_mess = packet_items(9)
            If packet_items(10) <> "" Then
                id_last_mess_receive_operator = packet_items(10)
            End If
            key_mess = packet_items(11)
            If packet_items(12) <> "" Then
                id_operator = packet_items(12)
            End If

            ' Type of user operator, client.
            type_user = packet_items(13)

            If packet_items(14) <> "" Then
                last_mess_send_oppc = packet_items(14)
            End If
            xmlr.Close()
        Catch ex As Exception
            ' Comparing a Long with Nothing compares it with 0, so the socket is stored only when
            ' some packet has already set a client id.
            If ID_User <> Nothing Then
                User_List(ID_User).obj_Client = mobjClient ' build the object of client.
            End If
            UpdateStatus("error de: linereceive" & ex.Message)
        End Try

        ' Select the different options according to the key sent and that was read in the xml (clients , operators , etc...)
        Select Case key_mess


            ' A client message: it is echoed back to the sending client, then forwarded to the
            ' operator named by packet slot 12. For a web operator it is also logged under a new
            ' operator message number so it can be replayed after a reconnect; for a windows
            ' operator Id_LastMess stays 0.
            Case "Client_Consult" ' This option is used to realize messages directed to other clients 

                Send("<?xml version=""1.0""?><Msg><Body>" & System.Security.SecurityElement.Escape(text_mess) & "</Body><USER_ID></USER_ID><CLIENT_ID>" & ID_User & "</CLIENT_ID><Str_To>client</Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>str_mess</Key></Msg>", User_List(ID_User).obj_Client, 0)
                Dim ID_LastMess_Oper As Long
                ' If it is an operator web and  begins a new session.
                If operator_class = "web_operator" Then
                    ' Example: if the operator's counter is at 4, this returns 5 and the log gains
                    ' "/5:<ID_User>: <text>/".
                    ID_LastMess_Oper = ID_LastMessServer_Oper(ID_User, text_mess)
                End If
                If operator_class <> "web_operator" Then
                    ' For a windows operator the shared user_option takes that operator's current
                    ' target, which is reported back in USER_ID.
                    user_option = Operator_List(id_operator).user_option
                End If

                Send("<?xml version=""1.0""?><Msg><Body>" & System.Security.SecurityElement.Escape(text_mess) & "</Body><USER_ID>" & user_option & "</USER_ID><CLIENT_ID>" & ID_User & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess>" & id_mess & "</Id_Mess><Key>str_mess</Key><id_operator></id_operator><Id_LastMess>" & ID_LastMess_Oper & "</Id_LastMess></Msg>", Operator_List(id_operator).obj_Client, 0)
                ListBox2.Items.Add("[Client: " & ID_User & "]  [Str_Msg: " & text_mess & "] [Time: " & Date.Now & "] [Id_Mess: " & id_mess & "]")
            ' Refreshing Time_Conexion keeps this client from being marked idle by Chk_Last_Conec.
            Case "session_RecieveTimeOut"
                User_List(ID_User).Time_Conexion = Date.Now
            ' A body of "First" registers a new client, gives it an id and assigns it an operator.
            ' Any other body is a reconnect under the id in slot 2: the socket is rebound, the
            ' contact time refreshed, and missed messages resent if the client's received count is
            ' behind.
            Case "Client_Session"  ' Session Clients (begins a new client) or (defines the current client)
                Dim lack_mess As Boolean = False ' Variable to know if thay are Messages of lack or not
                If text_mess <> "First" Then ' if it is the first time incoming 
                    User_List(ID_User).obj_Client = mobjClient ' pass the object client into the collection of the object clients.
                    User_List(ID_User).Time_Conexion = Date.Now
                    ' If it is the first message of the client, should send the information of any server message.
                    If LCase(text_mess).IndexOf("send_id") <> -1 Then ' determined if you need to send all messages or only that which he/she missed.
                        mess_list(ID_User).id_LastMessReceive = last_mess_send_oppc
                    End If
                    'gets the last message send by the server in a variable
                    SyncLock "Last_Mess"
                        id_mess = id_lastmess_server
                    End SyncLock

                    Try
                        Dim id_lastMessSend As Long = mess_list(ID_User).id_LastMessSend
                        Dim id_lastMessReceive As Long = mess_list(ID_User).id_LastMessReceive
                        ' Check if the last message send is different to the last message received of the client and send any messages lacks to the client.
                        If id_lastMessReceive < id_lastMessSend Then
                            Dim user_mess As String = ""
                            lack_mess = True
                            user_mess = mess_list(ID_User).mess
                            ' The search key "/n:" finds the start of the first missing entry,
                            ' since each entry is written as "/n: text/".
                            Dim pos As Integer = user_mess.IndexOf("/" + CStr(id_lastMessReceive + 1) + ":")
                            user_mess = user_mess.Substring(pos)
                            Dim i As Integer = 0
                            Dim char_index As Integer = 0
                            Dim mess_toclient As String = ""
                            ' Walks the tail of the log: at each "/" it steps two characters
                            ' ahead, copies characters up to the next "/" into state, and appends
                            ' state plus "/" to the reply, until one character before the end.
                            While char_index < user_mess.Length - 1
                                i = i + 1
                                Dim state As String = ""
                                Dim c As String
                                If user_mess.Chars(char_index) = "/"c Then
                                    char_index = char_index + 2
                                End If
                                While Not user_mess.Chars(char_index) = "/"c And char_index < user_mess.Length - 1
                                    c = user_mess.Chars(char_index)

                                    state = state + c
                                    char_index = char_index + 1
                                End While
                                mess_toclient = mess_toclient + state + "/"
                            End While
                            ' Id_LastMess carries the client's send counter, so after this reply
                            ' the client can report that number as received.
                            Send("<?xml version=""1.0""?><Msg><Body>" & mess_toclient & "</Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>Lack_Mess</Key><id_operator></id_operator><Id_LastMess>" & id_lastMessSend & "</Id_LastMess></Msg>", User_List(ID_User).obj_Client, 0)
                        End If
                    Catch ex As Exception
                        ListBox5.Items.Add("error= " + ex.ToString)
                    End Try
                    Try
                        ' The plain "Connected ok" reply is sent only when no Lack_Mess packet
                        ' went out above.
                        If lack_mess = False Then
                            Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID>" & user_client_name & "</USER_ID><CLIENT_ID>" & ID_User & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected>ok</Connected></Msg>", User_List(ID_User).obj_Client, 0)


                        End If
                    Catch ex As Exception
                        User_List(ID_User).obj_Client = mobjClient ' build the object of client.
                        UpdateStatus("error de: session no first conexion")
                        ListBox5.Items.Add("error en ""Key = session""   error= " + ex.ToString)
                    End Try
                Else ' if it is the first connection.
                    ' The whole first-connection step runs under SyncLock "ID_LastClient", so the
                    ' id increment, the array growth and the operator choice happen as one unit.
                    UpdateStatus("Connected Client:  " & ID_User)
                    Try
                        SyncLock "ID_LastClient"
                            ID_LastClient = ID_LastClient + 1
                            ' Both arrays are grown to ID_LastClient + 1 so the new id is a valid
                            ' index; e.g. the third client gets id 3 and arrays with slots 0 to 4.
                            ReDim Preserve User_List(ID_LastClient + 1)
                            ReDim Preserve mess_list(ID_LastClient + 1)
                            Dim next_op As Integer
                            Dim menor_operator As Integer = 1
                            Dim count_client_ant As Integer
                            Dim operator_clients As Integer 'variable to store the quantity of users choose.
                            Dim name_oper As String
                            ' Picks the connected operator with the fewest clients; because of the
                            ' >= test, ties go to the later index. Example: operators 1, 2 and 3
                            ' holding 2, 1 and 1 clients give id_operator = 3.
                            For next_op = 1 To id_lastoperator

                                If LCase(Operator_List(next_op).Session_State) = "connected" Then
                                    count_client_ant = Operator_List(next_op).count_clients

                                    ' menor_operator counts connected operators seen so far; the
                                    ' first one seeds the running minimum.
                                    If menor_operator = 1 Then
                                        operator_clients = count_client_ant
                                        id_operator = next_op
                                        name_oper = Operator_List(next_op).Operator_Name
                                    Else
                                        If operator_clients >= count_client_ant Then
                                            operator_clients = count_client_ant
                                            id_operator = next_op
                                            name_oper = Operator_List(next_op).Operator_Name
                                        End If
                                    End If
                                    menor_operator = menor_operator + 1
                                End If
                            Next
                            ' id_operator is still 0 when no operator is connected and slot 12 was
                            ' empty, so the client is told no_operator and the handler ends; the
                            ' id increment above stays in effect.
                            If id_operator < 1 Then
                                Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>no_operator</Key><id_operator></id_operator></Msg>", mobjClient, 0)

                                Exit Sub
                            End If
                            operator_clients = operator_clients + 1
                            ' The chosen operator's load grows by one here.
                            Operator_List(id_operator).count_clients = operator_clients
                            User_List(ID_LastClient).id_lastmess_oper = 0


                            total_count_clients = total_count_clients + 1
                            User_List(ID_LastClient).obj_Client = mobjClient ' pass the object client into the collection of the object clients.
                            User_List(ID_LastClient).Session_State = "connected"
                            User_List(ID_LastClient).Client_Name = user_client_name
                            User_List(ID_LastClient).id_operator = id_operator
                            User_List(ID_LastClient).Time_Conexion = Date.Now
                            mess_list(ID_LastClient).id_client = ID_LastClient

                            mess_list(ID_LastClient).id_LastMessReceive = 0
                            mess_list(ID_LastClient).id_LastMessSend = 0

                            ListBox1.Items.Clear()
                            Dim i As Integer
                            For i = 1 To User_List.Length - 1
                                If User_List(i).Session_State <> "" Then
                                    ListBox1.Items.Add("Id_User =  " & CStr(i) & "  Session_State = " & User_List(i).Session_State & " last contact = " & User_List(i).Time_Conexion & " Operador= " & User_List(i).id_operator)

                                End If
                            Next
                            Dim op_write_more As String = ""
                            Dim id_op_write_more As String = ""
                            Dim id_connected_user As String = ""
                            ' Builds the ids of every connected client as "1/3/4/", sent to the
                            ' client in Body and to the operator in Str_To.
                            For i = 1 To User_List.Length - 1

                                If LCase(User_List(i).Session_State) = "connected" Then
                                    id_connected_user = id_connected_user + CStr(i) + "/"
                                End If
                            Next
                            ' The Client_ID reply tells the new client its id in CLIENT_ID and its
                            ' operator's name and index.
                            Send("<?xml version=""1.0""?><Msg><Body>" & id_connected_user & "</Body><USER_ID>" & name_oper & "</USER_ID><CLIENT_ID>" & ID_LastClient & "</CLIENT_ID><Str_To>" & op_write_more & "</Str_To><Str_To_ID></Str_To_ID><Connected>ok</Connected><Id_Mess>" & id_mess & "</Id_Mess><Key>Client_ID</Key><id_operator>" & id_operator & "</id_operator></Msg>", mobjClient, 0)
                            ' If the Operator is a windows operator and Comes a new client, send the user option selected.
                            SyncLock "user_option"
                                If operator_class <> "web_operator" Then
                                    user_option = Operator_List(id_operator).user_option
                                End If
                                Operator_Client = Operator_List(id_operator).obj_Client
                                ' The Refresh packet gives the assigned operator its current
                                ' target, the connected client ids and the new client's id in
                                ' Str_To_ID.
                                Send("<?xml version=""1.0""?><Msg><Body>" + user_option + "</Body><USER_ID>" + id_op_write_more + "</USER_ID><CLIENT_ID></CLIENT_ID><Str_To>" + id_connected_user + "</Str_To><Str_To_ID>" + CStr(ID_LastClient) + "</Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>Refresh</Key></Msg>", Operator_Client, 0)
                            End SyncLock
                        End SyncLock
                    Catch ex As Exception
                        ListBox5.Items.Add("error en ""Key = session"" (first connection)  error= " + ex.ToString)
                    End Try
                End If
            ' A windows operator logging out: its entry is marked disconnected, the operator list
            ' box rebuilt, and the other operator entries whose state contains "connected" are
            ' told with operator_discon; the operator's count_clients and its clients' assignments
            ' are left as they are.
            Case "Operator_Win_SessionOut"
                Operator_List(id_operator).Session_State = "disconnected"
                ListBox3.Items.Clear()
                Dim i As Integer
                For i = 1 To Operator_List.Length - 1
                    If Operator_List(i).Session_State <> "" Then
                        ListBox3.Items.Add("Id_Operator =  " + CStr(i) + "  Session_State = " + Operator_List(i).Session_State)
                    End If
                Next
                Dim j As Integer
                For j = 1 To Operator_List.Length - 1
                    If Operator_List(j).ID_operator <> id_operator Then
                        If LCase(Operator_List(j).Session_State).IndexOf("connected") <> -1 Then
                            Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID>" & user_client_name & "</USER_ID><CLIENT_ID>" & id_operator & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>operator_discon</Key></Msg>", Operator_List(j).obj_Client, 0)
                        End If
                    End If
                Next
            ' Only slot 1 is refreshed, the slot the web operator always uses.
            Case "Operator_RecieveTimeOut"
                Operator_List(1).Last_Contact = Date.Now
            ' Changes the web operator's target, which operator_answer reads.
            Case "ch_option_oper"
                SyncLock "user_option"
                    user_option = text_mess
                End SyncLock
            ' Changes only this windows operator's own target, which win_operator_answer reads.
            Case "win_ch_option_oper" ' win option change.
                Operator_List(id_operator).user_option = text_mess

            ' Web operator session, always in slot 1. "First" resets the slot and its replay log
            ' and replies First; any other body rebinds the socket, refreshes Last_Contact and
            ' resends missed log entries when the operator's received count is behind.
            Case "Operator_Session" ' Session operators
                If text_mess = "First" Then
                    Try

                        user_option = "Todos los clientes"
                        UpdateStatus("Connected Operator:  ")

                        operator_class = "web_operator"

                        ' The counter and array grow as for a windows login, but the data below
                        ' goes into slot 1.
                        id_lastoperator = id_lastoperator + 1
                        ReDim Preserve Operator_List(id_lastoperator + 1)


                        Operator_List(1).obj_Client = mobjClient
                        Operator_List(1).Session_State = "connected"
                        Operator_List(1).ID_operator = 1
                        Operator_List(1).Operator_Name = "ANONIMOUS"
                        Operator_List(1).Last_Contact = Date.Now
                        mess_list_operators(1).id_LastMessReceive = 0
                        mess_list_operators(1).id_LastMessSend = 0
                        mess_list_operators(1).mess = ""

                        ListBox3.Items.Clear()
                        Dim i As Integer
                        For i = 1 To Operator_List.Length - 1
                            If Operator_List(i).Session_State <> "" Then
                                ListBox3.Items.Add("Id_Operator =  " + CStr(i) + "  Session_State = " + Operator_List(i).Session_State)
                            End If
                        Next

                        Operator_Client = mobjClient
                        Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected>ok</Connected><Id_Mess></Id_Mess><Key>First</Key></Msg>", Operator_Client, 0)

                    Catch ex As Exception
                        ListBox5.Items.Add("error en ""Key = operator_session"" (first connection)  error= " + ex.ToString)
                    End Try

                Else

                    Dim Lack_Messages As Boolean = False
                    operator_class = "web_operator"

                    Operator_Client = mobjClient
                    Operator_List(1).obj_Client = mobjClient ' create the property to the text client.
                    Operator_List(1).Last_Contact = Date.Now
                    ' As for clients, a body containing "send_id" means slot 14 carries the last
                    ' log number the operator has.
                    If LCase(text_mess).IndexOf("send_id") <> -1 Then ' determined if you need to send all messages or only that which he/she missed.
                        mess_list_operators(1).id_LastMessReceive = last_mess_send_oppc
                    End If

                    ' Complete, if it was necessary, the lost messages to the operator now.
                    Try
                        Dim id_lastMessSend As Long = mess_list_operators(1).id_LastMessSend
                        Dim id_lastMessReceive As Long = mess_list_operators(1).id_LastMessReceive
                        If id_lastMessReceive < id_lastMessSend Then
                            Dim user_mess As String = ""
                            Lack_Messages = True
                            user_mess = mess_list_operators(1).mess
                            Dim pos As Integer
                            ' Finds the first missing entry, whose key is "/n:" for n one above
                            ' the received count.
                            pos = user_mess.IndexOf("/" + CStr(id_lastMessReceive + 1) + ":")
                            user_mess = user_mess.Substring(pos)
                            Dim i As Integer = 0
                            Dim n As Integer = 0 ' first character of the string of messages
                            Dim mess_toclient As String = ""
                            While n < user_mess.Length - 1
                                i = i + 1
                                Dim state As String = ""
                                Dim c As String
                                If user_mess.Chars(n) = "/"c Then
                                    n = n + 2
                                End If
                                While Not user_mess.Chars(n) = "/"c And n < user_mess.Length - 1
                                    c = user_mess.Chars(n)
                                    state = state + c
                                    n = n + 1
                                End While

                                ' Drops the part up to the first colon. Example: a tail "/4:7:
                                ' hi//5:7: yo/" yields "7: hi/7: yo/", the client id and text of
                                ' entries 4 and 5.
                                Dim ini_cont As Integer = state.IndexOf(":")
                                state = state.Substring(ini_cont + 1)

                                mess_toclient = mess_toclient + state + "/"

                            End While
                            ' Id_LastMess carries the operator's send counter so the operator can
                            ' report it as received next time.
                            Send("<?xml version=""1.0""?><Msg><Body>" & System.Security.SecurityElement.Escape(mess_toclient) & "</Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>Lack_Mess</Key><id_operator></id_operator><Id_LastMess>" & id_lastMessSend & "</Id_LastMess></Msg>", Operator_Client, 0)

                        End If
                        Try
                            If Lack_Messages = False Then
                                Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected>ok</Connected></Msg>", Operator_Client, 0)

                            End If
                        Catch ex As Exception
                            User_List(ID_User).obj_Client = mobjClient ' build the object of client.
                            UpdateStatus("error de: session no first conexion")
                            ListBox5.Items.Add("error en ""Key = session""   error= " + ex.ToString)
                        End Try
                    Catch ex As Exception
                        ListBox5.Items.Add("error en ""Key = operator_session"" (no first connection)  error= " + ex.ToString)
                    End Try
                End If

            ' Routes an operator message: a numeric slot 3 names a single target operator index;
            ' anything else goes to every other operator entry whose state contains "connected".
            Case "to_operator" 'Web operator windows option
                Try
                    If IsNumeric(operator_client_name) Then ' send a variable from a customer to a specific operator.
                        Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID>" & user_client_name & "</USER_ID><CLIENT_ID>" & id_operator & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>from_operator</Key></Msg>", Operator_List(operator_client_name).obj_Client, 0)
                        ListBox2.Items.Add("[Operator " & id_operator & " ] " & text_mess & "  " & Date.Now & "  Message to operator: " & operator_client_name)
                    Else ' Send a type of variable from one customer to all operators
                        Dim i As Integer
                        For i = 1 To Operator_List.Length - 1
                            If Operator_List(i).ID_operator <> id_operator Then
                                If LCase(Operator_List(i).Session_State).IndexOf("connected") <> -1 Then
                                    Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID>" & user_client_name & "</USER_ID><CLIENT_ID>" & id_operator & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>from_operator</Key></Msg>", Operator_List(i).obj_Client, 0)
                                End If
                            End If
                        Next
                        ListBox2.Items.Add("[Operator " & id_operator & " ] " & text_mess & "  " & Date.Now & "  Message to operator: " & "All operators")
                    End If
                Catch ex As Exception
                    ListBox5.Items.Add("error en ""Key = to_operator""   error= " + ex.ToString)
                End Try
            ' Windows operator login. On "First" the new operator gets the next index, any earlier
            ' entry with the same password is marked disconnected, and the reply lists the
            ' operators still connected as "/i:name/". Every other slot then gets new_operator,
            ' and if an old session was replaced the operators are also told with operator_discon.
            Case "Operator_Win_Session" ' If it is the first operator, initializes Array Operator_List with his information.
                Dim operator_stateOld As Boolean = False
                If text_mess = "First" Then
                    Try
                        Dim id_operator_old As String
                        Dim operator_name As String
                        Dim sender_op As String ' variable that contains message send to the other operators(indicates that connected operator).
                        Dim user_password As String
                        sender_op = ""
                        ' Slot 3 carries the password here.
                        user_password = operator_client_name
                        id_lastoperator = id_lastoperator + 1
                        ReDim Preserve Operator_List(id_lastoperator + 1)

                        Dim id_new_operator As Integer = id_lastoperator
                        Dim i As Integer
                        For i = 1 To Operator_List.Length - 1
                            ' The new slot is already allocated but not yet filled when this loop
                            ' runs; an old session is marked disconnected before the connected
                            ' test, so it is left out of sender_op.
                            If LCase(Operator_List(i).password) = LCase(user_password) Then
                                Operator_List(i).Session_State = "disconnected"
                                id_operator_old = CStr(i)
                                operator_name = Operator_List(i).Operator_Name
                                operator_stateOld = True
                            End If
                            If LCase(Operator_List(i).Session_State) = "connected" Then
                                sender_op = sender_op + "/" + CStr(i) + ":" + Operator_List(i).Operator_Name + "/"
                            End If
                        Next
                        UpdateStatus("Connected Operator:  ")
                        Operator_List(id_lastoperator).count_clients = 0
                        Operator_List(id_lastoperator).ID_operator = id_lastoperator
                        Operator_List(id_lastoperator).Session_State = "connected"
                        Operator_List(id_lastoperator).Operator_Name = user_client_name
                        Operator_List(id_lastoperator).obj_Client = mobjClient
                        Operator_List(id_lastoperator).user_option = "Todos los clientes"
                        Operator_List(id_lastoperator).password = user_password
                        ListBox3.Items.Clear()
                        Dim n_oper As Integer
                        For n_oper = 1 To Operator_List.Length - 1
                            If Operator_List(n_oper).Session_State <> "" Then
                                ListBox3.Items.Add("Id_Operator =  " + CStr(n_oper) + " operator_name = " + Operator_List(n_oper).Operator_Name + "  Session_State = " + Operator_List(n_oper).Session_State)
                            End If
                        Next
                        Operator_Client = mobjClient
                        Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID>" & id_new_operator & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected>ok</Connected><Id_Mess></Id_Mess><Key>First</Key><nothing></nothing><Oper_Connected>" & sender_op & "</Oper_Connected></Msg>", Operator_Client, 0)
                        Dim i_operator As Integer
                        ' Goes to every other slot whatever its state; for a slot without a
                        ' socket, Send catches the exception and nothing is written.
                        For i_operator = 1 To Operator_List.Length - 1
                            If i_operator <> id_new_operator Then
                                Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID>" & user_client_name & "</USER_ID><CLIENT_ID>" & id_new_operator & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected>ok</Connected><Id_Mess></Id_Mess><Key>new_operator</Key><nothing></nothing><Oper_Connected></Oper_Connected></Msg>", Operator_List(i_operator).obj_Client, 0)
                            End If
                        Next
                        ' tell to the other operators that a old operator in discon and is an operator new, new in the session.
                        If operator_stateOld Then
                            Dim i_operator_oldconnected As Integer
                            For i_operator_oldconnected = 1 To Operator_List.Length - 1
                                If i_operator_oldconnected <> id_lastoperator Then
                                    If LCase(Operator_List(i_operator_oldconnected).Session_State).IndexOf("connected") <> -1 Then
                                        Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID>" + operator_name + "</USER_ID><CLIENT_ID>" + id_operator_old + "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>operator_discon</Key></Msg>", Operator_List(i_operator_oldconnected).obj_Client, 0)
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ListBox5.Items.Add("error en ""Key = operator_session"" (first connection)  error= " + ex.ToString)
                    End Try
                Else 'Connection first false
                    Try
                        ' A non-first packet from a windows operator: a positive slot 10 value is
                        ' stored as the current client's id_lastmess_oper, and the operator gets a
                        ' plain "Connected ok".
                        If packet_items(10) <> "" Then
                            If IsNumeric(id_last_mess_receive_operator) Then
                                If id_last_mess_receive_operator > 0 Then
                                    User_List(ID_User).id_lastmess_oper = id_last_mess_receive_operator
                                End If
                            End If
                        End If
                        Operator_Client = Operator_List(id_operator).obj_Client
                        Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected>ok</Connected></Msg>", Operator_Client, 0)

                    Catch ex As Exception
                    End Try
                End If
            ' A web operator's answer. With a broadcast target it is echoed to the operator and
            ' sent to each connected client under that client's next message number; otherwise
            ' user_option is taken as one client id, the message is logged for that client, and
            ' the operator is told whether the client is connected.
            Case "operator_answer" ' Messages from opeator web to Clients.
                Operator_Client = Operator_List(id_operator).obj_Client

                If user_option = "" Or user_option.IndexOf("Todos los clientes") <> -1 Then ' send a message to everyone cuando quiere comunicar con todos
                    Try
                        Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID>" & user_option & "</USER_ID><CLIENT_ID>" & id_client & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess>" & id_mess & "</Id_Mess><Key>operator_answer</Key></Msg>", Operator_Client, 0)
                        'send a msj a todos los clientes cuando se selecciono a todos
                        Dim Client As Long

                        Dim id_lastmess_send As Long
                        ' This loop starts at slot 0, which registration never fills, so its empty
                        ' state is skipped by the test below.
                        For Client = 0 To User_List.Length - 1

                            If LCase(User_List(Client).Session_State) = "connected" Then
                                ' Each client has its own counter, so the same broadcast can carry
                                ' different Id_LastMess values, e.g. 3 for one client and 8 for
                                ' another.
                                id_lastmess_send = ID_LastMessServer(Client, text_mess)
                                Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID></USER_ID><CLIENT_ID>" & id_client & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>str_mess</Key><id_operator></id_operator><Id_LastMess>" & id_lastmess_send & "</Id_LastMess></Msg>", User_List(Client).obj_Client, 0)

                                ListBox2.Items.Add("[Operator " & id_operator & " ] " & text_mess & "  " & Date.Now & "  Message to client: " & Client)
                            End If
                        Next
                    Catch ex As Exception
                        ListBox5.Items.Add("error en ""Key = operator_answer"" (user option =  )  error= " + ex.ToString)
                    End Try
                Else
                    Dim user_state As String
                    Dim last_mess_send As Long
                    ' The text target is converted to a Long client id here and again when
                    ' indexing User_List below.
                    last_mess_send = ID_LastMessServer(user_option, text_mess) ' Increases the counter of messages send and saves the message in the collection
                    ' The state is reported to the operator in Str_To, so it can tell whether the
                    ' answer reached a live session.
                    If LCase(User_List(user_option).Session_State) = "disconnected" Then
                        user_state = "disconnected"
                    Else
                        user_state = "connected"
                    End If
                    Try
                        Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID></USER_ID><CLIENT_ID>" & user_option & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>str_mess</Key><id_operator></id_operator><Id_LastMess>" & last_mess_send & "</Id_LastMess></Msg>", User_List(user_option).obj_Client, 0)
                        Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID>" & user_option & "</USER_ID><CLIENT_ID>" & user_option & "</CLIENT_ID><Str_To>" & user_state & "</Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess>" & id_mess & "</Id_Mess><Key>operator_answer</Key></Msg>", Operator_Client, 0)
                        ListBox2.Items.Add("[Operator " & id_operator & " ] " & text_mess & "  " & Date.Now & "  Message to client: " & user_option)
                    Catch ex As Exception
                        ListBox5.Items.Add("error en ""Key = operator_answer"" (user option = specified)  error= " + ex.ToString)
                    End Try
                End If
            ' Same routing as operator_answer, but the target is this windows operator's own
            ' user_option, and no echo is sent back to the operator.
            Case "win_operator_answer" 'Windows form option
                If Operator_List(id_operator).user_option = "" Or LCase(Operator_List(id_operator).user_option).IndexOf("todos los clientes") <> -1 Then ' send a message to everyone cuando quiere comunicar con todos
                    Try
                        'send a msj a todos los clientes cuando se selecciono a todos
                        Dim Client As Long

                        Dim id_lastmess_send As Long
                        For Client = 0 To User_List.Length - 1

                            If LCase(User_List(Client).Session_State) = "connected" Then
                                id_lastmess_send = ID_LastMessServer(Client, text_mess)
                                Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID></USER_ID><CLIENT_ID>" & id_client & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>str_mess</Key><id_operator></id_operator><Id_LastMess>" & id_lastmess_send & "</Id_LastMess></Msg>", User_List(Client).obj_Client, 0)

                                ListBox2.Items.Add("[Operator " & id_operator & " ] " & text_mess & "  " & Date.Now & "  Message to client: " & Client)
                            End If
                        Next
                    Catch ex As Exception
                        ListBox5.Items.Add("error en ""Key = operator_answer"" (user option =  )  error= " + ex.ToString)
                    End Try
                Else
                    'send todos los msjs a un cliente
                    Dim last_mess_send As Long
                    last_mess_send = ID_LastMessServer(Operator_List(id_operator).user_option, text_mess) ' Increases the counter of messages send and saves the message in the collection
                    Try
                        Send("<?xml version=""1.0""?><Msg><Body>" & text_mess & "</Body><USER_ID></USER_ID><CLIENT_ID>" & Operator_List(id_operator).user_option & "</CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>str_mess</Key><id_operator></id_operator><Id_LastMess>" & last_mess_send & "</Id_LastMess></Msg>", User_List(Operator_List(id_operator).user_option).obj_Client, 0)
                        ListBox2.Items.Add("[Operator " & id_operator & " ] " & text_mess & "  " & Date.Now & "  Message to client: " & Operator_List(id_operator).user_option)
                    Catch ex As Exception
                        ListBox5.Items.Add("error en ""Key = Win_operator_answer"" (user option = specified)  error= " + ex.ToString)
                    End Try
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Gives a client its next message number and logs the text for replay. Example: a send counter
    ''' of 2 and the text "hi" return 3, and the log gains "/3: hi/". If reading the entry fails,
    ''' the error is listed and counting restarts from 0 + 1.
    ''' </summary>
    Private Function ID_LastMessServer(ByVal id_client As Long, ByVal text_mess_send As String) As Long
        Dim id_lastmess_send As Long

        Dim mess_client_in_list As String
        Dim id_last_mess As Long
        Try
            'loads the last message inside the collection.
            id_lastmess_send = mess_list(id_client).id_LastMessSend

        Catch ex As Exception
            ListBox5.Items.Add(ex.ToString)
        End Try
        id_last_mess = id_lastmess_send + 1
        mess_list(id_client).id_LastMessSend = id_last_mess
        Try
            'Contains the actual last messages inside the object.
            mess_client_in_list = mess_list(id_client).mess
            mess_client_in_list = mess_client_in_list + "/" + CStr(id_last_mess) + ": " + text_mess_send + "/"
            mess_list(id_client).mess = mess_client_in_list


        Catch ex As Exception
            ListBox5.Items.Add(ex.ToString)
        End Try
        Return id_last_mess
    End Function
    ' Increases the counter of messages send by the server and saves the message in the collection 
    Private Function ID_LastMessServer_Oper(ByVal id_client As Long, ByVal text_mess_send As String) As Long
        ' Uses the single counter and log in slot 1 whatever id_client is passed; the id is
        ' written into the entry instead. Example: a counter of 4, client 7 and the text "hi"
        ' return 5 and append "/5:7: hi/".
        Dim id_lastmess_send As Long

        Dim mess_client_in_list As String
        Dim id_last_mess As Long
        Try
            'loads the last message inside the collection.
            id_lastmess_send = mess_list_operators(1).id_LastMessSend

        Catch ex As Exception
            ListBox5.Items.Add(ex.ToString)
        End Try
        id_last_mess = id_lastmess_send + 1
        mess_list_operators(1).id_LastMessSend = id_last_mess
        Try
            'Contains the actual last messages inside the object.
            mess_client_in_list = mess_list_operators(1).mess
            mess_client_in_list = mess_client_in_list + "/" + CStr(id_last_mess) + ":" + CStr(id_client) + ": " + text_mess_send + "/"
            mess_list_operators(1).mess = mess_client_in_list


        Catch ex As Exception
            ListBox5.Items.Add(ex.ToString)
        End Try
        Return id_last_mess
    End Function

    ''' <summary>
    ''' Writes one packet to a peer. The lock on the socket's stream keeps concurrent writes to one
    ''' peer from interleaving; a new StreamWriter writes UTF-8 and Flush pushes the bytes out. Any
    ''' exception, including a missing socket, is swallowed, so a failed send leaves no trace.
    ''' </summary>
    Public Sub Send(ByVal Data As String, ByVal client As System.Net.Sockets.TcpClient, ByVal Id As Integer)

        Try
            SyncLock client.GetStream ' Read in the collection if there's a stream of data activates it even avoiding other threats.
                Dim writer As New System.IO.StreamWriter(client.GetStream()) ' Object to send the writing to StreamWriter.
                writer.Write(Data) ' Sends and Writes the information of its variable data.
                writer.Flush() ' Cleans and sends its data.
                UpdateStatus("Send message: " + Data)
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Empties the clientes table row by row: the rows are read into the result named by tablename
    ''' and each id_client is deleted with its own statement, all under SyncLock "clientes". The
    ''' result is released on both the normal and the error path.
    ''' </summary>
    Private Sub DeleteTblClientes(ByVal tablename As String)

        Dim id_client As Byte
        Dim query As String
        Try
            SyncLock "clientes"
                query = "select * from clientes"
                UDA.GetResultSet(tablename, query)

                If UDA.RecordCount(tablename) > 0 Then
                    While Not UDA.EOF(tablename)
                        ' id_client is a Byte, so the stored value is converted to a Byte before
                        ' it goes into the delete statement.
                        id_client = UDA.DataResults(tablename).Item("id_client")
                        query = "delete from clientes"
                        query = query + " where id_client=" + CStr(id_client)
                        UDA.CommandText = query
                        UDA.ExecuteNonQuery()
                        UDA.MoveNext(tablename)

                    End While

                End If


            End SyncLock
            UDA.ReleaseResult(tablename)
        Catch ex As Exception
            'Exit the lock of the table 
            UDA.ReleaseResult(tablename)

        End Try
    End Sub
    ''' <summary>
    ''' Empties the messages table row by row, deleting by the id_client and id_mess pair read from
    ''' each row, and releases the result on both paths.
    ''' </summary>
    Private Sub DeleteTblmessages(ByVal tablename As String)

        Dim id_client As Integer
        Dim id_mess As Integer
        Dim query As String
        Try
            SyncLock "messages"
                query = "select * from messages"
                UDA.GetResultSet(tablename, query)

                If UDA.RecordCount(tablename) > 0 Then
                    While Not UDA.EOF(tablename)

                        id_client = UDA.DataResults(tablename).Item("id_client")
                        id_mess = UDA.DataResults(tablename).Item("id_mess")
                        query = "delete from messages"
                        query = query + " where id_client=" + CStr(id_client)
                        query = query + " and id_mess=" + CStr(id_mess)
                        UDA.CommandText = query
                        UDA.ExecuteNonQuery()
                        UDA.MoveNext(tablename)

                    End While
                    UDA.MoveFirst(tablename)
                End If
            End SyncLock
            UDA.ReleaseResult(tablename)

        Catch ex As Exception

            'Exit the lock of the table 
            UDA.ReleaseResult(tablename)

        End Try
    End Sub

    ''' <summary>
    ''' Clears str_mess for every operators row, matching each row by its name and password; single
    ''' quotes are doubled so the values stay inside their SQL string literals.
    ''' </summary>
    Private Sub UpdateTbloperators(ByVal tablename As String)

        Dim operator_name As String
        Dim password As String
        Dim str_mess As String = ""
        Dim query As String
        Try
            SyncLock "operators"
                query = "select * from operators"
                UDA.GetResultSet(tablename, query)
                While Not UDA.EOF(tablename)
                    operator_name = UDA.DataResults(tablename).Item("operator_name")
                    password = UDA.DataResults(tablename).Item("password")
                    query = "update operators set "
                    query = query + "str_mess='" + Replace(str_mess, "'", "''") + "'"
                    query = query + " where operator_name='" + Replace(operator_name, "'", "''") + "'"
                    query = query + " and password='" + Replace(password, "'", "''") + "'"
                    UDA.CommandText = query
                    UDA.ExecuteNonQuery()
                    UDA.MoveNext(tablename)
                End While
                UDA.MoveFirst(tablename)
            End SyncLock
            UDA.ReleaseResult(tablename)
        Catch ex As Exception
            'Exit the lock of the table 
            Try
                UDA.ReleaseResult(tablename)
            Catch
            End Try
        End Try


    End Sub
    ''' <summary>
    ''' Resets str_mess and user_option to empty text in the operatorsweb row with id_operator 1,
    ''' the row of the web operator.
    ''' </summary>
    Private Sub UpdateTbloperatorsweb(ByVal tablename As String)

        Dim str_mess As String = ""
        Dim state_oper As String = ""
        Dim query As String
        Try
            SyncLock "operatorsweb"
                query = "update operatorsweb set "
                query = query + "str_mess='" + str_mess + "',"
                query = query + "user_option='" + state_oper + "'"
                query = query + " where id_operator= " + CStr(1)

                UDA.CommandText = query

                UDA.ExecuteNonQuery()
            End SyncLock
        Catch ex As Exception
            'Exit the lock of the table 
            Try
                UDA.ReleaseResult(tablename)
            Catch
            End Try
        End Try


    End Sub

    ''' <summary>
    ''' Deletes every operatorsweb row one by one through a result named cl_operatorsweb, whatever
    ''' tablename is passed.
    ''' </summary>
    Private Sub DeleteTbloperatorsweb(ByVal tablename As String)
        Dim id_operator As Integer
        Dim query As String
        Try
            SyncLock "operatorsweb"
                query = "select * from operatorsweb"
                UDA.GetResultSet("cl_operatorsweb", query)

                While Not UDA.EOF("cl_operatorsweb")
                    id_operator = UDA.DataResults("cl_operatorsweb").Item("id_operator")
                    query = "delete from operatorsweb"
                    query = query + " where id_operator=" + CStr(id_operator)

                    UDA.CommandText = query

                    UDA.ExecuteNonQuery()

                    UDA.MoveNext("cl_operatorsweb")

                End While
                UDA.MoveFirst("cl_operatorsweb")
            End SyncLock
            UDA.ReleaseResult("cl_operatorsweb")

        Catch ex As Exception

            'Exit the lock of the table 
            Try
                UDA.ReleaseResult("cl_operatorsweb")
            Catch

            End Try


        End Try
    End Sub

    ''' <summary>
    ''' Idle check run by the timer. For each connected operator, its connected clients with more
    ''' than 3 minutes since Time_Conexion are marked disconnected; if any were, the operatorsweb
    ''' row is updated and the operator gets a Users_Disconnected packet with the dropped ids and
    ''' the ids still connected. Afterwards the web operator is dropped the same way, and each
    ''' connected client is told server_out.
    ''' </summary>
    Private Sub Chk_Last_Conec()
        Dim k As Integer
        Dim j As Integer
        Dim i As Integer
        Dim time_online As Date
        Dim my_time As Date
        Dim elapsed_time As Double
        Dim state_elapsed_time As Boolean = False
        Dim disconnected_users As String = ""
        ' This local user_option hides the field, so for a web operator it stays Nothing and the
        ' Body is sent empty.
        Dim user_option As String
        Dim diff_time As TimeSpan
        Dim count_clients_conection As String ' count of conected users;
        Dim count_clients_conect As Integer = 0
        Dim id_connected_user As String = ""
        ' Each client's idle time is measured against this single time taken once at the start.
        my_time = Now
        Dim state As String = ""

        For j = 1 To Operator_List.Length - 1
            If LCase(Operator_List(j).Session_State) = "connected" Then
                disconnected_users = ""
                id_connected_user = ""
                state = ""
                state_elapsed_time = False
                ' Only this operator's clients are checked; count_clients on the operator is not
                ' lowered for the ones dropped.
                For k = 1 To User_List.Length - 1
                    Try
                        If User_List(k).id_operator = j Then
                            If LCase(User_List(k).Session_State) = "connected" Then
                                time_online = User_List(k).Time_Conexion
                                diff_time = my_time.Subtract(time_online)
                                elapsed_time = diff_time.TotalMinutes
                                ' Example: a client last seen 4 minutes before the tick has 4 > 3
                                ' elapsed minutes and is marked disconnected.
                                If elapsed_time > 3 Then
                                    User_List(k).Session_State = "disconnected"
                                    disconnected_users = disconnected_users + "/" + CStr(k) + "/"
                                    state_elapsed_time = True
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                Next
                ' lista clientes online 
                For k = 1 To User_List.Length - 1
                    ' Built after the loop above, so only clients that survived the check are
                    ' listed.
                    If User_List(k).id_operator = j Then
                        If LCase(User_List(k).Session_State) = "connected" Then
                            id_connected_user = id_connected_user + CStr(k) + "/"

                        End If
                    End If
                Next
                ' lista de clientes online 

                ListBox1.Items.Clear()
                If state_elapsed_time Then
                    ' The list written to the table covers every disconnected client, not only
                    ' those dropped on this tick; count_clients_conect is not reset between
                    ' operators.
                    For i = 0 To User_List.Length - 1
                        If User_List(i).Session_State <> "" Then
                            If LCase(User_List(i).Session_State) = "disconnected" Then
                                count_clients_conect = count_clients_conect + 1
                                state = state + "/" + CStr(i) + "/"
                            End If
                        End If
                    Next
                    count_clients_conection = CStr(count_clients_conect)
                    'actualiza la tabla operatorsweb
                    Try
                        SyncLock "operatorsweb"
                            Dim operator_name As String
                            Dim query As String
                            operator_name = "Anonimous"
                            query = "update operatorsweb set "
                            query = query + "disconusers='" + state + "'"
                            query = query + " where operator_name='" + operator_name + "'"
                            UDA.CommandText = query
                            UDA.ExecuteNonQuery()
                        End SyncLock
                    Catch ex As Exception
                    End Try
                    SyncLock "user_option"
                        If operator_class <> "web_operator" Then
                            user_option = Operator_List(j).user_option
                        End If
                        ' Goes to operator j with the dropped ids in USER_ID and the ids still
                        ' connected in Str_To.
                        Send("<?xml version=""1.0""?><Msg><Body>" + user_option + "</Body><USER_ID>" + disconnected_users + "</USER_ID><CLIENT_ID></CLIENT_ID><Str_To>" + id_connected_user + "</Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>Users_Disconnected</Key></Msg>", Operator_List(j).obj_Client, 0)
                    End SyncLock
                End If
            End If

        Next

        ' ListBox1 is rebuilt once after all operators, so it shows states after this tick.
        For i = 1 To User_List.Length - 1
            If User_List(i).Session_State <> "" Then
                ListBox1.Items.Add("Id_User =  " + CStr(i) + "  Session_State =  " + User_List(i).Session_State + " last contact = " + User_List(i).Time_Conexion + " Operador= " + CStr(User_List(i).id_operator))
            End If
        Next
        If operator_class = "web_operator" Then
            If LCase(Operator_List(1).Session_State) = "connected" Then
                my_time = Now
                time_online = Operator_List(1).Last_Contact
                diff_time = my_time.Subtract(time_online)
                elapsed_time = diff_time.TotalMinutes
                ' Same 3-minute limit as for clients, measured from the web operator's
                ' Last_Contact.
                If elapsed_time > 3 Then
                    Operator_List(1).Session_State = "disconnected"
                    Dim i_client As Integer
                    For i_client = 1 To User_List.Length - 1
                        If LCase(User_List(i_client).Session_State) = "connected" Then
                            Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To>client</Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>server_out</Key></Msg>", User_List(i_client).obj_Client, 0)
                        End If
                    Next
                    ListBox3.Items.Clear()
                    ListBox3.Items.Add("Id_Operator = 1   Session_State = " + Operator_List(1).Session_State)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' A WinForms timer raises Tick on the window's thread, the same thread that runs New_Client
    ''' through Invoke, so ticks and packet handling do not overlap.
    ''' </summary>
    Private Sub TimerSessionTimeOut_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSessionTimeOut.Tick
        SessionTimeOut()

    End Sub

    ''' <summary>
    ''' Keepalive: every connected client gets a packet with empty fields, and a web operator gets
    ''' SessionTimeOut carrying the current target.
    ''' </summary>
    Private Sub SessionTimeOut()
        Dim t As Integer
        For t = 0 To User_List.Length - 1
            If LCase(User_List(t).Session_State) = "connected" Then
                Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key></Key><id_operator></id_operator><Id_LastMess></Id_LastMess></Msg>", User_List(t).obj_Client, 0)
            End If
        Next

        If operator_class = "web_operator" Then
            Operator_Client = Operator_List(1).obj_Client
            Send("<?xml version=""1.0""?><Msg><Body>" + user_option + "</Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>SessionTimeOut</Key></Msg>", Operator_Client, 0)

        End If

    End Sub

    Private Sub TimerChkConnection_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerChkConnection.Tick
        Chk_Last_Conec()
    End Sub

    ''' <summary>
    ''' Shutdown in order: empty the clientes table, tell operators and connected clients the server
    ''' is going, stop the listening thread and listener, then close sockets and the database. Most
    ''' steps have their own Try, so a failure in one does not stop the later steps.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        lstStatus.Items.Clear()
        UpdateStatus("ESTA CERRANDO")
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Try
            DeleteTblClientes("clsclientes")

        Catch
        End Try

        ' Windows mode notifies every connected operator entry; web mode notifies only slot 1.
        If operator_class = "win_operator" Then
            Try
                For j = 1 To Operator_List.Length - 1
                    If LCase(Operator_List(j).Session_State) = "connected" Then
                        Try
                            Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>ServerOut</Key></Msg>", Operator_List(j).obj_Client, 0)
                        Catch
                        End Try
                    End If

                Next
            Catch
            End Try
        Else
            Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To></Str_To><Str_To_ID></Str_To_ID><Connected>ok</Connected><Id_Mess></Id_Mess><Key>ServerOut</Key></Msg>", Operator_List(1).obj_Client, 0)
        End If

        For k = 1 To User_List.Length - 1
            If LCase(User_List(k).Session_State) = "connected" Then
                Send("<?xml version=""1.0""?><Msg><Body></Body><USER_ID></USER_ID><CLIENT_ID></CLIENT_ID><Str_To>client</Str_To><Str_To_ID></Str_To_ID><Connected></Connected><Id_Mess></Id_Mess><Key>server_out</Key></Msg>", User_List(k).obj_Client, 0)

            End If
        Next
        Try
            mobjThread.Abort() ' abort the listening loop while it waits for a connection (once stopped, it only spins on exceptions).
        Catch
        End Try
        Try
            ' After Stop, AcceptTcpClient no longer waits for connections, which is what makes the
            ' loop in Listen spin if it is still running.
            mobjListener.Stop() ' stop the listener.
        Catch
        End Try
        Try
            For i = 1 To User_List.Length - 1
                User_List(i).obj_Client.Close()
            Next

        Catch

        End Try
        Try
            mobjClient.Close()
        Catch

        End Try
        Try
            UDA.Close()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Builds a Jet OLE DB connection string for a database file in the executable's folder. The
    ''' folder is found by cutting the file name off the assembly's location, keeping the trailing
    ''' separator, so the file name can be appended directly.
    ''' </summary>
    Private Function GetConnStr() As String
        Dim strPath As String
        Dim location As String
        Dim puntero_path As Integer
        location = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' Length of the location minus the length of its file name is the length of the folder
        ' part including the last separator.
        puntero_path = Len(location) - Len(System.IO.Path.GetFileName(location))
        strPath = Microsoft.VisualBasic.Left(location, puntero_path)
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + strPath + "wrtdemo.mdb"
    End Function

End Class
