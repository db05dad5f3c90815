' Stand-in for a QUARITIX station, and with mode=modem for a dial-up modem with a station behind
' it. It is no device: it plays the device's side of the serial protocol that GalneVia speaks, on
' its standard input and output, which socat links to a pseudo-terminal (see README). Its state
' comes from its arguments, key=value:
'   version=3.0221 voltage=12.3 boot=2269 addr= (station address) nak=0 (1: does not answer LEVEL)
'   noupdate=0 (1: does not answer UPDATE)
'   DA DC DI DS DV ME MU MI OD A# FL PS IF: the fields of the ident reply
'   mode=modem nocarrier=NUMBER (a number that answers NO CARRIER)
' Every line it receives is written to standard error, for the tests to read.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class Station
    Public Const DLE As Char = ChrW(&H10)
    Private ReadOnly Args As Dictionary(Of String, String)
    Private ReadOnly Output As Action(Of String)
    Private ReadOnly Line As New StringBuilder
    Private AfterDle As Boolean
    Private UpdateMode As Boolean
    Private ChecksumsHeld As Boolean = True
    Private EndSeen As Boolean
    Private Segment As Integer
    Private NewMajor As Integer = -1
    Private NewBuild As Integer = -1

    Public Sub New(ByVal settings As Dictionary(Of String, String), ByVal send As Action(Of String))
        Args = settings
        Output = send
    End Sub

    Private Function Arg(ByVal name As String, ByVal fallback As String) As String
        Dim v As String = Nothing
        If Args.TryGetValue(name, v) Then Return v
        Return fallback
    End Function

    Public Sub Feed(ByVal c As Char)
        If AfterDle Then
            AfterDle = False
            Line.Clear()
            If c = ChrW(1) AndAlso UpdateMode Then Output(DLE & ChrW(6))
            If c = ChrW(4) Then
                Console.Error.WriteLine("<DLE EOT>")
                Output(DLE & ChrW(4))
                If UpdateMode Then Restart()
            End If
        ElseIf c = DLE Then
            AfterDle = True
        ElseIf c = vbCr Then
            Dim text As String = Line.ToString()
            Line.Clear()
            Console.Error.WriteLine(text)
            Handle(text)
        ElseIf c <> vbLf Then
            Line.Append(c)
        End If
    End Sub

    ''' <summary>The station starts again with what the update brought: command mode, new version.</summary>
    Private Sub Restart()
        UpdateMode = False
        EndSeen = False
        If NewMajor >= 0 AndAlso NewBuild >= 0 Then
            Args("version") = NewMajor.ToString() & "." & NewBuild.ToString("D4")
        End If
        ChecksumsHeld = True
    End Sub

    Private Sub Handle(ByVal text As String)
        Dim start As Integer = text.IndexOfAny("!*?:".ToCharArray())
        If start < 0 Then Exit Sub
        Dim kind As Char = text(start)
        If kind = ":"c Then
            If UpdateMode Then Record(text.Substring(start))
            Exit Sub
        End If
        Dim rest As String = text.Substring(start + 1)
        Dim n As Integer = 0
        While n < rest.Length AndAlso (Char.IsDigit(rest(n)) OrElse rest(n) = " "c)
            n += 1
        End While
        Dim address As String = rest.Substring(0, n).Trim()
        If address.Length > 0 AndAlso address <> Arg("addr", "").Trim() Then Exit Sub
        Dim command As String = rest.Substring(n)

        If UpdateMode Then
            If kind = "!"c AndAlso command = "CRC" Then
                Output(DLE & If(ChecksumsHeld, ChrW(&H16), ChrW(&H18)))
                ' With the end acknowledged and every checksum held, the new firmware starts.
                If EndSeen AndAlso ChecksumsHeld Then Restart()
            ElseIf kind = "*"c AndAlso command = "UPDATE" Then
                Output(DLE & ChrW(&H15))
            End If
            Exit Sub
        End If

        Select Case kind & command
            Case "!?0"
                Output(Ident())
            Case "*LEVEL"
                If Arg("nak", "0") = "1" Then
                    Output(DLE & ChrW(&H15))
                Else
                    Output("LEVEL: VOLTAGE >" & Arg("voltage", "12.3") & "V" & vbCrLf & DLE & ChrW(6))
                End If
            Case "?XR00003F30,8"
                Dim boot As Integer = CInt(Arg("boot", "2269"))
                Dim bytes As New StringBuilder("00003F30: 00 00 00 00")
                For i As Integer = 0 To 3
                    bytes.Append(" " & ((boot >> (8 * i)) And &HFF).ToString("X2"))
                Next
                Output(bytes.ToString() & "  " & vbCrLf)
            Case "*UPDATE"
                If Arg("noupdate", "0") = "1" Then Exit Sub
                UpdateMode = True
                Segment = 0
                Output("VERSION " & Arg("version", "3.0221") & vbCr)
            Case "*ADMIN SAVE CONFIG"
                Output(DLE & ChrW(6))
            Case "*ADMIN LOAD CONFIG"
                Output("|")
                For Each progress As Char In "....I....|"
                    Thread.Sleep(300)
                    Output(progress)
                Next
            Case "!"
                Output("<!>")
            Case Else
                ' Appendix commands: a "*" command is acknowledged, any other is echoed.
                If kind = "*"c Then Output(DLE & ChrW(6)) Else Output("<" & kind & command & ">")
        End Select
    End Sub

    Private Function Ident() As String
        Dim s As New StringBuilder("*+ QUARITIX/EZ V" & Arg("version", "3.0221") & " station stand-in" & vbCrLf)
        Dim defaults As String(,) = {{"DA", "1"}, {"DC", "3"}, {"DI", "1"}, {"DS", "QX0000012345"}, {"DV", "2"},
                                     {"ME", "1"}, {"MU", "0"}, {"MI", "10"}, {"OD", "120"}, {"A#", "7"},
                                     {"FL", "0"}, {"PS", "1"}, {"IF", "0"}}
        For i As Integer = 0 To defaults.GetLength(0) - 1
            Dim name As String = defaults(i, 0)
            If name = "IF" Then s.Append(New String("."c, Math.Max(0, 200 - s.Length)) & vbCrLf)
            s.Append(name & ": " & Arg(name, defaults(i, 1)) & vbCrLf)
        Next
        Return s.ToString()
    End Function

    ''' <summary>Checks an Intel HEX record and notes the version that the program records carry.</summary>
    Private Sub Record(ByVal r As String)
        If r = ":00000001FF" Then
            EndSeen = True
            Output(DLE & ChrW(4))
            Exit Sub
        End If
        Dim sum As Integer = 0
        Dim data As New List(Of Integer)
        Try
            For i As Integer = 1 To r.Length - 2 Step 2
                Dim b As Integer = Convert.ToInt32(r.Substring(i, 2), 16)
                sum += b
                data.Add(b)
            Next
        Catch ex As FormatException
            sum = 1
        End Try
        If (sum And &HFF) <> 0 OrElse r.Length Mod 2 = 0 OrElse data.Count < 5 OrElse data(0) <> data.Count - 5 Then
            ChecksumsHeld = False
        ElseIf data(3) = 2 Then
            Segment = (data(4) << 8) Or data(5)
        ElseIf data(3) = 0 AndAlso Segment = &H7000 Then
            Dim address As Integer = (data(1) << 8) Or data(2)
            If address = &H7F00 AndAlso data.Count >= 4 + 14 + 1 Then NewMajor = data(4 + 12) Or (data(4 + 13) << 8)
            If address = &H7F10 Then NewBuild = data(4) Or (data(5) << 8) Or (data(6) << 16) Or (data(7) << 24)
        End If
        Output(DLE & ChrW(6))
    End Sub
End Class

''' <summary>
''' A Hayes modem in front of a station: AT commands in command mode, ATD dials and connects, then
''' bytes pass to the station until "+++" followed by a second of silence.
''' </summary>
Public Class Modem
    Private ReadOnly Args As Dictionary(Of String, String)
    Private ReadOnly Output As Action(Of String)
    Private ReadOnly Behind As Station
    Private ReadOnly Line As New StringBuilder
    Private Echo As Boolean = True
    Private Connected As Boolean
    Private LastByte As Date = Date.MinValue
    Private Pluses As Integer

    Public Sub New(ByVal settings As Dictionary(Of String, String), ByVal send As Action(Of String))
        Args = settings
        Output = send
        Behind = New Station(settings, send)
    End Sub

    Public Sub Feed(ByVal c As Char)
        LastByte = Now
        If Connected Then
            If c = "+"c Then
                Pluses += 1
                ' Only the silence after the third "+" is checked here, whereas a Hayes modem also
                ' requires a guard time of silence before the "+++" for it to count as an escape.
                If Pluses = 3 Then EscapeAfterSilence()
                Exit Sub
            End If
            For i As Integer = 1 To Pluses
                Behind.Feed("+"c)
            Next
            Pluses = 0
            Behind.Feed(c)
            Exit Sub
        End If
        If Echo Then Output(c)
        If c = vbCr Then
            Dim command As String = Line.ToString().Trim()
            Line.Clear()
            Console.Error.WriteLine(command)
            If command.Length > 0 Then Answer(command)
        ElseIf c <> vbLf Then
            Line.Append(c)
        End If
    End Sub

    ''' <summary>The escape counts only when a second of silence follows it.</summary>
    Private Sub EscapeAfterSilence()
        Dim mark As Date = LastByte
        Dim t As New Thread(Sub()
                                Thread.Sleep(1000)
                                SyncLock Me
                                    If LastByte = mark AndAlso Connected Then
                                        Connected = False
                                        Pluses = 0
                                        Output(vbCrLf & "OK" & vbCrLf)
                                    End If
                                End SyncLock
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Answer(ByVal command As String)
        Dim upper As String = command.ToUpperInvariant()
        If Not upper.StartsWith("AT") Then
            Output(vbCrLf & "ERROR" & vbCrLf)
            Exit Sub
        End If
        Dim body As String = upper.Substring(2)
        If body.StartsWith("D") Then
            Dim number As String = body.Substring(1).TrimStart("T"c, "P"c)
            Thread.Sleep(500)
            If Args.ContainsKey("nocarrier") AndAlso Args("nocarrier") = number Then
                Output(vbCrLf & "NO CARRIER" & vbCrLf)
            Else
                Connected = True
                ' The stub always reports a fixed CONNECT 9600 after half a second unless the
                ' dialled number matches nocarrier; a real modem reports the speed it negotiated
                ' and can fail to connect for other reasons.
                Output(vbCrLf & "CONNECT 9600" & vbCrLf)
            End If
        ElseIf body.Contains("?") Then
            ' Every query gets a value of 0 here, whatever register or setting it names, whereas a
            ' Hayes modem answers with the current value.
            Output(vbCrLf & body.Replace("?", "") & ": 0" & vbCrLf & vbCrLf & "OK" & vbCrLf)
        ElseIf body = "" OrElse body = "H" OrElse body = "H0" OrElse body = "Z" OrElse body.StartsWith("&") OrElse body.StartsWith("S") OrElse body.StartsWith("E") OrElse body.StartsWith("V") OrElse body.StartsWith("Q") OrElse body.StartsWith("X") OrElse body.StartsWith("M") OrElse body.StartsWith("L") Then
            ' Only the exact forms E0 and E1 change echo in this stub, so a bare ATE leaves it as
            ' it is, unlike Hayes, where an omitted parameter counts as 0. ATZ likewise answers OK
            ' without resetting echo.
            If body = "E0" Then Echo = False
            If body = "E1" Then Echo = True
            Output(vbCrLf & "OK" & vbCrLf)
        Else
            Output(vbCrLf & "ERROR" & vbCrLf)
        End If
    End Sub
End Class

Module Program
    Sub Main(ByVal argv As String())
        Dim settings As New Dictionary(Of String, String)
        For Each a As String In argv
            Dim eq As Integer = a.IndexOf("="c)
            If eq > 0 Then settings(a.Substring(0, eq)) = a.Substring(eq + 1)
        Next
        Dim stdout As Stream = Console.OpenStandardOutput()
        Dim gate As New Object
        Dim send As Action(Of String) = Sub(s As String)
                                            SyncLock gate
                                                Dim b As Byte() = Encoding.GetEncoding(28591).GetBytes(s)
                                                stdout.Write(b, 0, b.Length)
                                                stdout.Flush()
                                            End SyncLock
                                        End Sub
        Dim feed As Action(Of Char)
        If settings.ContainsKey("mode") AndAlso settings("mode") = "modem" Then
            Dim m As New Modem(settings, send)
            feed = Sub(c As Char)
                       SyncLock m
                           m.Feed(c)
                       End SyncLock
                   End Sub
        Else
            feed = AddressOf New Station(settings, send).Feed
        End If
        Dim stdin As Stream = Console.OpenStandardInput()
        Do
            Dim b As Integer = stdin.ReadByte()
            If b < 0 Then Exit Do
            feed(ChrW(b))
        Loop
    End Sub
End Module
