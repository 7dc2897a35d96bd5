<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs of shared/JOBS.md. Each test starts the server as Main does (the window on its own STA
' thread, listening on 9012) in a new working folder with a Chat.mdb made from src/Chat.sql.
Public Class JobTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly window As Thread
    Private form As Form1

    Public Sub New()
        Environment.CurrentDirectory = Directory.CreateDirectory(folder).FullName
        Sql(File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(Form1).Assembly.Location), "Chat.sql")))
        ' What an earlier run left behind, for the start to clear.
        Sql("insert into clientes values (7); insert into messages values (7, 3);
             insert into operatorsweb values (1, 'Anonimous', 'hello', '4', '')")
        window = New Thread(Sub()
                                form = New Form1
                                Application.Run(form)
                            End Sub)
        window.SetApartmentState(ApartmentState.STA)
        window.Start()
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do
            Try
                Send("").Close()
                Exit Do
            Catch ex As SocketException When Date.Now < deadline
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If window.IsAlive Then form.Invoke(New Action(AddressOf form.Close))
        window.Join()
        Directory.Delete(folder, True)
    End Sub

    ' A packet of 15 children, each read by its position.
    Private Shared Function Send(ByVal key As String, Optional ByVal body As String = "", Optional ByVal userId As String = "",
                                 Optional ByVal clientId As String = "", Optional ByVal strTo As String = "",
                                 Optional ByVal idOperator As String = "", Optional ByVal lastMess As String = "") As Peer
        Dim values() As String = {body, userId, clientId, strTo, "", "", "", "", "", "", "", key, idOperator, "", lastMess}
        Return New Peer("<?xml version=""1.0""?><Msg>" & String.Concat(values.Select(Function(v, i) $"<P{i}>{v}</P{i}>")) & "</Msg>")
    End Function

    Private Shared Function Login(ByVal name As String) As Peer
        Login = Send("Operator_Win_Session", "First", name, strTo:=name & "-password")
        Login.Reply("First")
    End Function

    Private Shared Function Join(ByVal name As String) As Peer
        Join = Send("Client_Session", "First", name)
        Join.Reply("Client_ID")
    End Function

    Private Shared Function WebOperator() As Peer
        WebOperator = Send("Operator_Session", "First")
        Assert.Equal("First", WebOperator.Reply().<Key>.Value)
    End Function

    ' Runs a statement on Chat.mdb and returns the first column of its first row, if any.
    Private Shared Function Sql(ByVal query As String) As Object
        Dim db As New UDALib.UDataAccess
        db.Open("Data Source=Chat.mdb")
        db.GetResultSet("result", query)
        Sql = If(db.EOF("result"), Nothing, db.DataResults("result")(0))
        db.Close()
    End Function

    Private Function Status() As String
        Return form.Invoke(New Func(Of String)(Function() String.Join(vbLf, CType(form.Controls("lstStatus"), ListBox).Items.Cast(Of Object))))
    End Function

    ' Runs a timer's Tick handler on the window's thread.
    Private Sub Tick(ByVal handler As String)
        form.Invoke(New Action(Sub() GetType(Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})))
    End Sub

    ' Puts the last contact of an entry of User_List or Operator_List five minutes back.
    Private Sub Age(ByVal list As String, ByVal index As Integer, ByVal member As String)
        form.Invoke(New Action(Sub()
                                   Dim entries As Array = GetType(Form1).GetField(list, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
                                   Dim entry As ValueType = entries.GetValue(index)
                                   entry.GetType().GetField(member).SetValue(entry, CStr(Date.Now.AddMinutes(-5)))
                                   entries.SetValue(entry, index)
                               End Sub))
    End Sub

    <Fact> Public Sub Job01_StartClearsTheTablesAndListens()
        Assert.Equal(0L, Sql("select count(*) from clientes") + Sql("select count(*) from messages"))
        Assert.Equal("", Sql("select str_mess || user_option from operatorsweb where id_operator = 1"))
        Assert.Contains("listen", Status())
    End Sub

    <Fact> Public Sub Job03_ClientJoins()
        For Each name As String In "abcdefghijkl"
            Assert.Equal("no_operator", Send("Client_Session", "First", name).Reply().<Key>.Value)
        Next
        Dim ana As Peer = Login("ana")
        Dim joined As XElement = Send("Client_Session", "First", "dora").Reply()
        Assert.Equal({"Client_ID", "1"}, {joined.<Key>.Value, joined.<id_operator>.Value})
        Assert.Equal(joined.<CLIENT_ID>.Value, ana.Reply("Refresh").<Str_To_ID>.Value)
    End Sub

    <Fact> Public Sub Job10_OperatorToOperator()
        Dim ana As Peer = Login("ana")
        Dim bob As Peer = Login("bob")
        Dim cid As Peer = Login("cid")
        Send("to_operator", "just you", "bob", strTo:="1", idOperator:="2")
        Send("to_operator", "all of you", "bob", strTo:="all", idOperator:="2")
        Assert.Equal({"just you", "all of you"}, {ana.Reply("from_operator").<Body>.Value, ana.Reply("from_operator").<Body>.Value})
        Assert.Equal("all of you", cid.Reply("from_operator").<Body>.Value)
        Assert.False(bob.Gets("from_operator"))
    End Sub

    <Fact> Public Sub Job11_WindowsOperatorLogsOut()
        Dim ana As Peer = Login("ana")
        Dim bob As Peer = Login("bob")
        Send("Operator_Win_SessionOut", userId:="bob", idOperator:="2")
        Assert.Equal("2", ana.Reply("operator_discon").<CLIENT_ID>.Value)
        Assert.False(bob.Gets("operator_discon"))
    End Sub
End Class
