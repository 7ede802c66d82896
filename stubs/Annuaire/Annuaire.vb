' Stand-in for the Active Directory that LoginController and Notification query, which can't be had
' here: a small LDAP server answering only what Mono's System.DirectoryServices sends them. A simple
' bind by account name (refused with invalidCredentials when the password is wrong), a search with the
' filter (sAMAccountName=x) returning that account's entry with the asked attributes, and unbind.
' Accounts come from annuaire.txt. Usage: Annuaire <port> <accounts file>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Annuaire
    Private ReadOnly Accounts As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Names As String() = {"sAMAccountName", "userPassword", "mail", "givenName", "sn", "memberOf"}

    Sub Main(args As String())
        For Each line In File.ReadAllLines(args(1))
            If line.Trim() <> "" AndAlso Not line.StartsWith("#") Then Accounts(line.Split(";"c)(0)) = line.Split(";"c)
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("Annuaire : ldap://127.0.0.1:" & args(0) & ", " & Accounts.Count & " comptes")
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using stream = client.GetStream()
            Try
                Do
                    Dim msg = Read(stream)
                    If msg Is Nothing Then Exit Do
                    Dim parts = Children(msg)
                    Dim id = parts(0).Value, op = parts(1)
                    Select Case op.Tag
                        Case &H60 ' bind: version, name, simple password [0]
                            Dim f = Children(op.Value)
                            Dim name = Text(f(1).Value), pwd = Text(f(2).Value)
                            Dim acc As String() = Nothing
                            Dim ok = Accounts.TryGetValue(name, acc) AndAlso acc(1) = pwd
                            Console.WriteLine("bind " & name & If(ok, " ok", " refusé"))
                            Send(stream, id, Result(&H61, If(ok, 0, 49)))
                            If Not ok Then Exit Do
                        Case &H42 ' unbind
                            Exit Do
                        Case &H63 ' search: base, scope, deref, size, time, typesOnly, filter, attributes
                            Dim f = Children(op.Value)
                            Dim wanted = Children(f(7).Value).Select(Function(a) Text(a.Value)).ToList()
                            Dim name = ""
                            If f(6).Tag = &HA3 Then ' equality: attribute, value
                                Dim eq = Children(f(6).Value)
                                If Text(eq(0).Value).Equals("sAMAccountName", StringComparison.OrdinalIgnoreCase) Then name = Text(eq(1).Value)
                            End If
                            Dim acc As String() = Nothing
                            Dim found = Accounts.TryGetValue(name, acc)
                            Console.WriteLine("search sAMAccountName=" & name & If(found, " : trouvé", " : aucun"))
                            If found Then Send(stream, id, Entry(acc, wanted))
                            Send(stream, id, Result(&H65, 0))
                            ' The callers are done once their search has come back (a refused one once its bind
                            ' has), so the connection is closed: Mono's client, when it closes a connection itself
                            ' (from its finalizer, as the callers never dispose it), races its own reader thread
                            ' and can kill the application; closed here, the reader thread ends it in peace.
                            Thread.Sleep(100)
                            Exit Do
                        Case Else
                            Console.WriteLine("requête ignorée " & Hex(op.Tag))
                    End Select
                Loop
            Catch ex As Exception
                Console.WriteLine("connexion fermée : " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>SearchResultEntry: the DN and the asked attributes (all but the password when none asked).</summary>
    Private Function Entry(acc As String(), wanted As List(Of String)) As Byte()
        Dim attrs As New List(Of Byte())
        For i = 0 To Names.Length - 1
            If i = 1 OrElse i >= acc.Length OrElse acc(i) = "" Then Continue For
            If wanted.Count > 0 AndAlso Not wanted.Contains(Names(i), StringComparer.OrdinalIgnoreCase) Then Continue For
            Dim values = acc(i).Split("|"c).Select(Function(v) Tlv(&H4, Encoding.UTF8.GetBytes(v)))
            attrs.Add(Tlv(&H30, Tlv(&H4, Encoding.UTF8.GetBytes(Names(i))), Tlv(&H31, values.ToArray())))
        Next
        Dim dn = "CN=" & (acc(3) & " " & acc(4)).Trim() & ",OU=Utilisateurs,DC=corp,DC=example"
        Return Tlv(&H64, Tlv(&H4, Encoding.UTF8.GetBytes(dn)), Tlv(&H30, attrs.ToArray()))
    End Function

    ''' <summary>An LDAPResult (resultCode, matchedDN, diagnosticMessage) under the given tag.</summary>
    Private Function Result(tag As Byte, code As Byte) As Byte()
        Return Tlv(tag, Tlv(&HA, {code}), Tlv(&H4), Tlv(&H4))
    End Function

    Private Sub Send(stream As Stream, id As Byte(), op As Byte())
        Dim msg = Tlv(&H30, Tlv(&H2, id), op)
        stream.Write(msg, 0, msg.Length)
    End Sub

    ' Minimal BER: tag, definite length (short or long form), content.
    Private Function Tlv(tag As Byte, ParamArray parts As Byte()()) As Byte()
        Dim content = parts.SelectMany(Function(p) p).ToArray()
        Dim len As New List(Of Byte)
        Dim n = content.Length
        Do While n > 0
            len.Insert(0, CByte(n And &HFF))
            n >>= 8
        Loop
        Dim head As New List(Of Byte) From {tag}
        If content.Length < 128 Then head.Add(CByte(content.Length)) Else head.Add(CByte(&H80 Or len.Count)) : head.AddRange(len)
        Return head.Concat(content).ToArray()
    End Function

    Private Function Read(stream As Stream) As Byte()
        If stream.ReadByte() < 0 Then Return Nothing
        Dim buf(Length(AddressOf stream.ReadByte) - 1) As Byte
        stream.ReadExactly(buf, 0, buf.Length)
        Return buf
    End Function

    Private Function Children(data As Byte()) As List(Of (Tag As Byte, Value As Byte()))
        Dim list As New List(Of (Tag As Byte, Value As Byte()))
        Dim pos = 0
        Do While pos < data.Length
            Dim tag = data(pos)
            pos += 1
            Dim len = Length(Function()
                                 pos += 1
                                 Return data(pos - 1)
                             End Function)
            list.Add((tag, data.Skip(pos).Take(len).ToArray()))
            pos += len
        Loop
        Return list
    End Function

    Private Function Length(nextByte As Func(Of Integer)) As Integer
        Dim len = nextByte()
        If len < 128 Then Return len
        Dim n = len And &H7F
        len = 0
        For i = 1 To n
            len = (len << 8) Or nextByte()
        Next
        Return len
    End Function

    Private Function Text(bytes As Byte()) As String
        Return Encoding.UTF8.GetString(bytes)
    End Function
End Module
