<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs of shared/JOBS.md. Each test starts the server as Main does (the window on its own STA
' thread, listening on 9012) in a new working folder with a Chat.mdb made from src/Chat.sql.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random temporary folder, so every test starts from a fresh Chat.mdb;
    ''' Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly window As Thread
    ''' <summary>
    ''' Assigned on the window thread inside the thread's lambda; other threads reach it only
    ''' through Invoke.
    ''' </summary>
    Private form As Form1

    Public Sub New()
        ' The working folder is process-wide, and UDataAccess opens its SQLite file by bare name
        ' in the working folder, so the server and Sql both reach the Chat.mdb of this folder;
        ' this is also why the assembly turns off test parallelization.
        Environment.CurrentDirectory = Directory.CreateDirectory(folder).FullName
        ' The schema script is run before the form starts, so the tables exist when the server
        ' clears them at start.
        Sql(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Chat.sql")))
        ' What an earlier run left behind, for the start to clear.
        Sql("insert into clientes values (7); insert into messages values (7, 3);
             insert into operatorsweb values (1, 'Anonimous', 'hello', '4', '')")
        ' Form1 is created and run on its own thread with its own message loop, so the test thread
        ' stays free to send packets and wait for replies.
        window = New Thread(Sub()
                                form = New Form1
                                Application.Run(form)
                            End Sub)
        window.SetApartmentState(ApartmentState.STA)
        window.Start()
        ' Polls until the server accepts a connection: a refused connect throws SocketException,
        ' which is retried every 100 ms. Once 30 seconds pass or the window thread has ended, the
        ' filter is false and the exception escapes the constructor.
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do
            Try
                Send("").Close()
                Exit Do
            Catch ex As SocketException When Date.Now < deadline AndAlso window.IsAlive
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Close must run on the thread that owns the form; if that thread has already ended, as in
        ' Job14, there is nothing to close.
        If window.IsAlive Then form.Invoke(New Action(AddressOf form.Close))
        ' The folder is deleted only after Application.Run has returned, so the server is no
        ' longer running when its working folder goes away.
        window.Join()
        Directory.Delete(folder, True)
    End Sub

    ' A packet of 15 children, each read by its position.
    Private Shared Function Send(ByVal key As String, Optional ByVal body As String = "", Optional ByVal userId As String = "",
                                 Optional ByVal clientId As String = "", Optional ByVal strTo As String = "",
                                 Optional ByVal idOperator As String = "", Optional ByVal lastMess As String = "") As Peer
        ' Fills positions P0 to P14: body at 0, userId 1, clientId 2, strTo 3, key 11, idOperator
        ' 12, lastMess 14, and the rest empty. For example, Send("Client_Session", "First",
        ' "dora") gives <P0>First</P0><P1>dora</P1> and <P11>Client_Session</P11>. Values go in
        ' unescaped, so callers pass XML entities themselves.
        Dim values() As String = {body, userId, clientId, strTo, "", "", "", "", "", "", "", key, idOperator, "", lastMess}
        ' The index overload of Select numbers the element names, so the fifteen values become P0
        ' through P14 in order.
        Return New Peer("<?xml version=""1.0""?><Msg>" & String.Concat(values.Select(Function(v, i) $"<P{i}>{v}</P{i}>")) & "</Msg>")
    End Function

    Private Shared Function Login(ByVal name As String) As Peer
        ' The password child is the name followed by "-password". Reply("First") skips any other
        ' packets until the login answer arrives.
        Login = Send("Operator_Win_Session", "First", name, strTo:=name & "-password")
        Login.Reply("First")
    End Function

    Private Shared Function Join(ByVal name As String) As Peer
        ' Waits for the Client_ID packet, which carries the number the server gave the new client.
        Join = Send("Client_Session", "First", name)
        Join.Reply("Client_ID")
    End Function

    Private Shared Function WebOperator() As Peer
        WebOperator = Send("Operator_Session", "First")
        ' Takes the very first reply unfiltered and requires its Key to be First.
        Assert.Equal("First", WebOperator.Reply().<Key>.Value)
    End Function

    ' Runs a statement on Chat.mdb and returns the first column of its first row, if any.
    Private Shared Function Sql(ByVal query As String) As Object
        ' A new connection is opened per call and closed at the end, so no database handle stays
        ' open between the server's own accesses.
        Dim db As New UDALib.UDataAccess
        db.Open("Data Source=Chat.mdb")
        db.GetResultSet("result", query)
        ' Statements with no rows, such as inserts, yield Nothing. SQLite counts come back as
        ' Long, which is why the tests compare with 0L.
        Sql = If(db.EOF("result"), Nothing, db.DataResults("result")(0))
        db.Close()
    End Function

    Private Function Status() As String
        ' The list box is found by control name and read on the window thread; its items are
        ' joined with line feeds so that Contains can match any line.
        Return form.Invoke(New Func(Of String)(Function() String.Join(vbLf, CType(form.Controls("lstStatus"), ListBox).Items.Cast(Of Object))))
    End Function

    ' Runs a timer's Tick handler on the window's thread.
    Private Sub Tick(ByVal handler As String)
        ' Finds the private handler by name and calls it with the form as sender, as its timer
        ' would. Invoke waits, so the tick has finished when Tick returns.
        form.Invoke(New Action(Sub() GetType(Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})))
    End Sub

    ' Puts the last contact of an entry of User_List or Operator_List five minutes back.
    Private Sub Age(ByVal list As String, ByVal index As Integer, ByVal member As String)
        form.Invoke(New Action(Sub()
                                   ' The list holds value-type entries, so GetValue returns a
                                   ' boxed copy.
                                   Dim entries As Array = GetType(Form1).GetField(list, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
                                   Dim entry As ValueType = entries.GetValue(index)
                                   ' Setting the field on the boxed copy changes only that copy,
                                   ' so it is stored back below; the time is written as a string
                                   ' five minutes in the past.
                                   entry.GetType().GetField(member).SetValue(entry, CStr(Date.Now.AddMinutes(-5)))
                                   ' Without this write-back the array would keep the old contact
                                   ' time.
                                   entries.SetValue(entry, index)
                               End Sub))
    End Sub

    <Fact> Public Sub Job01_StartClearsTheTablesAndListens()
        ' The rows seeded before the start must be gone from both tables.
        Assert.Equal(0L, Sql("select count(*) from clientes") + Sql("select count(*) from messages"))
        ' The seeded 'hello' and '4' of operator 1 must have been emptied.
        Assert.Equal("", Sql("select str_mess || user_option from operatorsweb where id_operator = 1"))
        Assert.Contains("listen", Status())
    End Sub

    <Fact> Public Sub Job02_WindowsOperatorLogsIn()
        Dim ana As Peer = Login("ana")
        Dim bob As Peer = Send("Operator_Win_Session", "First", "bob", strTo:="bob-password")
        ' A second operator gets CLIENT_ID 2 and a list of the operators already logged in.
        Dim first As XElement = bob.Reply()
        Assert.Equal({"First", "2"}, {first.<Key>.Value, first.<CLIENT_ID>.Value})
        Assert.Contains("1:ana", first.<Oper_Connected>.Value)
        Assert.Equal("2", ana.Reply("new_operator").<CLIENT_ID>.Value)
        ' The answer to this "again" packet arrives on bob's earlier login connection; the
        ' connection of this Send is never read.
        Send("Operator_Win_Session", "again", idOperator:="2")
        Assert.Equal("ok", bob.Reply().<Connected>.Value)
    End Sub

    <Fact> Public Sub RepeatedPasswordLogsOutTheOlderSession()
        Login("ana")
        Dim bob As Peer = Login("bob")
        ' Logging ana in again tells bob that session 1 of ana has ended.
        Login("ana")
        Dim told As XElement = bob.Reply("operator_discon")
        Assert.Equal({"1", "ana"}, {told.<CLIENT_ID>.Value, told.<USER_ID>.Value})
    End Sub

    <Fact> Public Sub Job03_ClientJoins()
        ' Iterating a string yields its twelve characters, and each becomes a client name; with no
        ' operator logged in, each join is refused with no_operator.
        For Each name As String In "abcdefghijkl"
            Assert.Equal("no_operator", Send("Client_Session", "First", name).Reply().<Key>.Value)
        Next
        ' Held open across the later packets, so they must be answered even while this connection
        ' stays silent.
        Dim silent As New TcpClient("127.0.0.1", 9012) ' a peer that sends nothing yet
        Dim ana As Peer = Login("ana")
        Dim joined As XElement = Send("Client_Session", "First", "dora").Reply()
        Assert.Equal({"Client_ID", "1"}, {joined.<Key>.Value, joined.<id_operator>.Value})
        ' The operator is told of the new client through Refresh, whose Str_To_ID matches the
        ' CLIENT_ID the client got.
        Assert.Equal(joined.<CLIENT_ID>.Value, ana.Reply("Refresh").<Str_To_ID>.Value)
        silent.Close()
    End Sub

    <Fact> Public Sub ClientGoesToTheLeastBusyOperator()
        Login("ana")
        Login("bob")
        Dim first As String = Send("Client_Session", "First", "carl").Reply().<id_operator>.Value
        Dim second As String = Send("Client_Session", "First", "dora").Reply().<id_operator>.Value
        ' With two operators logged in, two clients in a row go to different operators.
        Assert.NotEqual(first, second)
    End Sub

    <Fact> Public Sub Job04_ClientComesBackForWhatItMissed()
        Login("ana")
        Dim carl As Peer = Join("carl")
        Send("win_operator_answer", "while you were away", idOperator:="1")
        ' The answer reaches carl as message number 1.
        Assert.Equal("1", carl.Reply().<Id_LastMess>.Value)
        ' A client that reports last message 0 gets the missed message back as Lack_Mess.
        Dim missed As XElement = Send("Client_Session", "send_id", clientId:="1", lastMess:="0").Reply()
        Assert.Equal("Lack_Mess", missed.<Key>.Value)
        Assert.Contains("while you were away", missed.<Body>.Value)
        Dim upToDate As XElement = Send("Client_Session", "send_id", clientId:="1", lastMess:="1").Reply()
        ' A client that is up to date gets Connected ok and no Key; & "" turns a missing Key into
        ' an empty string.
        Assert.Equal({"ok", ""}, {upToDate.<Connected>.Value, upToDate.<Key>.Value & ""})
    End Sub

    <Fact> Public Sub Job05_ClientConsults()
        Dim ana As Peer = Login("ana")
        Dim carl As Peer = Join("carl")
        Send("Client_Consult", "where is my order", clientId:="1", idOperator:="1")
        Dim echo As XElement = carl.Reply()
        Assert.Equal({"str_mess", "where is my order", "client"}, {echo.<Key>.Value, echo.<Body>.Value, echo.<Str_To>.Value})
        Dim consult As XElement = ana.Reply("str_mess")
        Assert.Equal({"where is my order", "1"}, {consult.<Body>.Value, consult.<CLIENT_ID>.Value})
        Call New Peer("").Close() ' sends nothing: the client keeps its connection
        ' The entities are decoded when the server parses the packet and escaped again in its
        ' replies, so each receiver parses back the literal text.
        Send("Client_Consult", "is 2 &lt; 3 &amp; &lt;Key&gt;x&lt;/Key&gt;", clientId:="1", idOperator:="1")
        Assert.Equal("is 2 < 3 & <Key>x</Key>", carl.Reply().<Body>.Value)
        Assert.Equal("is 2 < 3 & <Key>x</Key>", ana.Reply("str_mess").<Body>.Value)
    End Sub

    <Fact> Public Sub Job06_KeepAlivesRenewTheLastContact()
        Dim web As Peer = WebOperator()
        Dim carl As Peer = Join("carl")
        ' Both last contacts are pushed five minutes back, and the keep-alives below must renew
        ' them before the idle check runs.
        Age("User_List", 1, "Time_Conexion")
        Age("Operator_List", 1, "Last_Contact")
        Send("session_RecieveTimeOut", clientId:="1")
        Send("Operator_RecieveTimeOut")
        Join("dora") ' answered once the keep-alives before it are taken
        Tick("TimerChkConnection_Tick")
        Assert.False(web.Gets("Users_Disconnected"))
        Assert.False(carl.Gets("server_out"))
    End Sub

    <Fact> Public Sub Job07_WindowsOperatorAnswers()
        Login("ana")
        Dim carl As Peer = Join("carl")
        Dim dora As Peer = Join("dora")
        Send("win_ch_option_oper", "1", idOperator:="1")
        Send("win_operator_answer", "only carl", idOperator:="1")
        Send("win_ch_option_oper", "Todos los clientes", idOperator:="1")
        Send("win_operator_answer", "everyone", idOperator:="1")
        Dim toCarl As XElement = carl.Reply()
        Assert.Equal({"str_mess", "only carl", "1"}, {toCarl.<Key>.Value, toCarl.<Body>.Value, toCarl.<Id_LastMess>.Value})
        toCarl = carl.Reply()
        ' Message numbers count per client: carl's second message is 2, while dora's first shared
        ' one is 1.
        Assert.Equal({"everyone", "2"}, {toCarl.<Body>.Value, toCarl.<Id_LastMess>.Value})
        Dim toDora As XElement = dora.Reply()
        Assert.Equal({"everyone", "1"}, {toDora.<Body>.Value, toDora.<Id_LastMess>.Value})
    End Sub

    <Fact> Public Sub Job08_WebOperatorGetsTheConsultsItMissed()
        Dim web As Peer = WebOperator()
        Join("carl")
        Send("Client_Consult", "are you there", clientId:="1", idOperator:="1")
        Assert.Equal("are you there", web.Reply("str_mess").<Body>.Value)
        Dim missed As XElement = Send("Operator_Session", "send_id", lastMess:="0").Reply()
        Assert.Equal("Lack_Mess", missed.<Key>.Value)
        Assert.Contains("are you there", missed.<Body>.Value)
    End Sub

    <Fact> Public Sub Job09_WebOperatorAnswers()
        Dim web As Peer = WebOperator()
        Dim carl As Peer = Join("carl")
        Dim dora As Peer = Join("dora")
        Send("ch_option_oper", "1")
        Send("operator_answer", "only carl", idOperator:="1")
        Send("ch_option_oper", "Todos los clientes")
        Send("operator_answer", "everyone", idOperator:="1")
        Assert.Equal({"only carl", "everyone"}, {carl.Reply().<Body>.Value, carl.Reply().<Body>.Value})
        Assert.Equal("everyone", dora.Reply().<Body>.Value)
        ' The web operator receives a copy of each of its own answers.
        Assert.Equal({"only carl", "everyone"}, {web.Reply("operator_answer").<Body>.Value, web.Reply("operator_answer").<Body>.Value})
    End Sub

    <Fact> Public Sub Job10_OperatorToOperator()
        Dim ana As Peer = Login("ana")
        Dim bob As Peer = Login("bob")
        Dim cid As Peer = Login("cid")
        ' strTo 1 reaches only operator 1; "all" reaches every other operator but not the sender.
        Send("to_operator", "just you", "bob", strTo:="1", idOperator:="2")
        Send("to_operator", "all of you", "bob", strTo:="all", idOperator:="2")
        Assert.Equal({"just you", "all of you"}, {ana.Reply("from_operator").<Body>.Value, ana.Reply("from_operator").<Body>.Value})
        Assert.Equal("all of you", cid.Reply("from_operator").<Body>.Value)
        ' Gets waits only half a second, so a missing packet fails the check quickly instead of
        ' hanging the test.
        Assert.False(bob.Gets("from_operator"))
    End Sub

    <Fact> Public Sub Job11_WindowsOperatorLogsOut()
        Dim ana As Peer = Login("ana")
        Dim bob As Peer = Login("bob")
        Send("Operator_Win_SessionOut", userId:="bob", idOperator:="2")
        Assert.Equal("2", ana.Reply("operator_discon").<CLIENT_ID>.Value)
        Assert.False(bob.Gets("operator_discon"))
    End Sub

    <Fact> Public Sub Job12_IdleCheckDisconnectsSilentSessions()
        Dim web As Peer = WebOperator()
        Dim carl As Peer = Join("carl")
        Dim dora As Peer = Join("dora")
        ' Only carl, entry 1, and the web operator are aged, while dora stays current.
        Age("User_List", 1, "Time_Conexion")
        Age("Operator_List", 1, "Last_Contact")
        Tick("TimerChkConnection_Tick")
        ' The disconnected client is reported to the operator and also stored in its disconusers
        ' column.
        Assert.Contains("/1/", web.Reply("Users_Disconnected").<USER_ID>.Value)
        Assert.Contains("/1/", Sql("select disconusers from operatorsweb where id_operator = 1"))
        Assert.Equal("server_out", dora.Reply().<Key>.Value)
        Assert.False(carl.Gets("server_out"))
    End Sub

    <Fact> Public Sub IdleCheckTellsEachOperatorOfItsOwnClients()
        Login("ana")
        Dim bob As Peer = Login("bob")
        Join("carl") ' to bob, as eve; dora to ana
        Join("dora")
        Join("eve")
        Age("User_List", 1, "Time_Conexion")
        ' Entries 1 and 2, carl and dora, go stale, but bob is told only of client 1, with Str_To
        ' holding 3/.
        Age("User_List", 2, "Time_Conexion")
        Tick("TimerChkConnection_Tick")
        Dim told As XElement = bob.Reply("Users_Disconnected")
        Assert.Equal({"/1/", "3/"}, {told.<USER_ID>.Value, told.<Str_To>.Value})
    End Sub

    <Fact> Public Sub Job13_SessionPing()
        Dim web As Peer = WebOperator()
        Dim carl As Peer = Join("carl")
        Tick("TimerSessionTimeOut_Tick")
        ' The session ping reaches the client as a packet with an empty Key.
        Assert.Equal("", carl.Reply().<Key>.Value)
        Assert.True(web.Gets("SessionTimeOut"))
    End Sub

    <Fact> Public Sub Job14_ClosingTheWindow()
        Dim ana As Peer = Login("ana")
        Dim carl As Peer = Join("carl")
        ' A row inserted just before closing must also be cleared when the window closes.
        Sql("insert into clientes values (1)")
        form.Invoke(New Action(AddressOf form.Close))
        ' Application.Run must return within ten seconds; Dispose then skips its own Close because
        ' the thread has ended.
        Assert.True(window.Join(10000))
        Assert.True(ana.Gets("ServerOut"))
        Assert.Equal("server_out", carl.Reply().<Key>.Value)
        Assert.Equal(0L, Sql("select count(*) from clientes"))
        ' After closing, nothing listens on port 9012, so the connection is refused.
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 9012))
    End Sub

    <Fact> Public Sub Job15_NotXmlIsReportedAndServingGoesOn()
        ' A packet that is not XML must not stop the server: the next client is still answered,
        ' and an error line appears in the status list.
        Call New Peer("this is not xml").Close()
        Assert.Equal("no_operator", Send("Client_Session", "First").Reply().<Key>.Value)
        Assert.Contains("error", Status())
    End Sub
End Class
