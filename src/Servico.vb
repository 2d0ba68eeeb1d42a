''' <summary>
''' The service's start: opens the Connection from the .NET connection string given on the command
''' line and runs the e-mail and SMS senders pass after pass until it is stopped.
''' </summary>
Module Servico

    Sub Main(ByVal args() As String)
        Dim db As New Connection
        db.NetConnectionString = args(0)
        db.Open()
        Dim nCommander As New Commander
        System.IO.Directory.CreateDirectory(nCommander.Caminho & "log")
        Dim nEmailAutomatico As New EmailAutomatico(db, nCommander)
        Dim nTotalVoiceSMS As New TotalVoiceSMS(db, nCommander)
        ' Seconds between passes: the second argument, or 60.
        Dim nPausa As Integer = If(args.Length > 1, CInt(args(1)), 60)
        Do
            nEmailAutomatico.Processa()
            nTotalVoiceSMS.Processa()
            Threading.Thread.Sleep(nPausa * 1000)
        Loop
    End Sub

End Module
