' Runs a one-connection SMTP server on a loopback port chosen by the system. The constructor uses
' openssl to make a one-day self-signed certificate and a PKCS#12 file that X509Certificate2 can
' load with its key, then starts listening and hands the connection to Atender on a background
' thread. Atender answers each command with a fixed code, switches to TLS on STARTTLS and accepts
' any login. The test reads Mensaje and EstadoAlEnviar after sending, since Atender writes them.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Servidor SMTP mínimo de la prueba del correo, en 127.0.0.1, con STARTTLS sobre un certificado
''' de usar y tirar hecho con openssl. Guarda el mensaje recibido y el estado de la ventana de
''' progreso al recibir MAIL FROM.
''' </summary>
Friend Class ServidorSmtp
    ''' <summary>
    ''' Set from the listener after it starts, because it is created with port 0.
    ''' </summary>
    Public ReadOnly Puerto As Integer
    Public ReadOnly Certificado As X509Certificate2
    Public Mensaje As String
    Public EstadoAlEnviar As String
    Private ReadOnly lst As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        Dim sDir = CarpetaTemp()
        Correr("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=127.0.0.1 -days 1 -keyout " & sDir & "k.pem -out " & sDir & "c.pem")
        ' The PKCS#12 export uses password "x", which the next line needs in order to load the
        ' certificate.
        Correr("openssl", "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass:x -inkey " & sDir & "k.pem -in " & sDir & "c.pem -out " & sDir & "c.pfx")
        Certificado = New X509Certificate2(sDir & "c.pfx", "x")
        lst.Start()
        Puerto = CType(lst.LocalEndpoint, IPEndPoint).Port
        ' A background thread does not keep the test process alive if no client ever connects.
        Dim hilo As New Threading.Thread(AddressOf Atender) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Private Sub Atender()
        ' Only one connection is accepted, and the thread ends when it closes.
        Using c = lst.AcceptTcpClient()
            Dim s As IO.Stream = c.GetStream()
            Dim r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim boTls = False
            w.WriteLine("220 prueba")
            Do
                Dim l = r.ReadLine()
                If l Is Nothing Then Exit Do
                Dim sCmd = l.ToUpperInvariant()
                If sCmd.StartsWith("EHLO") Then
                    w.WriteLine("250-prueba")
                    ' Before TLS only STARTTLS is offered and after it only AUTH, so a client is
                    ' led through the upgrade before it logs in.
                    w.WriteLine(If(boTls, "250 AUTH LOGIN PLAIN", "250 STARTTLS"))
                ElseIf sCmd = "STARTTLS" Then
                    w.WriteLine("220 listo")
                    ' The reply above goes out on the plain stream, and the handshake then runs on
                    ' the same socket.
                    Dim ssl As New SslStream(s)
                    ssl.AuthenticateAsServer(Certificado)
                    s = ssl
                    ' The reader and writer are rebuilt over the TLS stream, since the old ones
                    ' would read and write raw bytes.
                    r = New StreamReader(s)
                    w = New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
                    boTls = True
                ElseIf sCmd = "AUTH LOGIN" Then
                    ' Sends the two login prompts, discards the client's two replies and accepts
                    ' any credentials.
                    w.WriteLine("334 VXNlcm5hbWU6")
                    r.ReadLine()
                    w.WriteLine("334 UGFzc3dvcmQ6")
                    r.ReadLine()
                    w.WriteLine("235 ok")
                ElseIf sCmd.StartsWith("AUTH") Then
                    w.WriteLine("235 ok")
                ElseIf sCmd.StartsWith("MAIL FROM") Then
                    ' Runs on the server thread while the client is still sending, capturing the
                    ' progress window's label and bar value at that moment.
                    Dim frm = Application.OpenForms.OfType(Of frmUTC_Proceso).LastOrDefault(Function(f) f.Text.StartsWith("Enviando correo"))
                    If frm IsNot Nothing Then EstadoAlEnviar = frm.lbEstado.Text & "|" & frm.Progreso1.Value
                    w.WriteLine("250 ok")
                ElseIf sCmd = "DATA" Then
                    w.WriteLine("354 adelante")
                    Dim sb As New Text.StringBuilder
                    ' Collects message lines until the lone "." that ends SMTP DATA.
                    Do
                        l = r.ReadLine()
                        If l = "." Then Exit Do
                        sb.AppendLine(l)
                    Loop
                    Mensaje = sb.ToString()
                    w.WriteLine("250 recibido")
                ElseIf sCmd = "QUIT" Then
                    w.WriteLine("221 adios")
                    Exit Do
                Else
                    ' Any other command, such as RCPT TO, simply gets a 250 reply.
                    w.WriteLine("250 ok")
                End If
            Loop
        End Using
    End Sub
End Class
