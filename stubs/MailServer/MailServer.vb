' Stand-in for the SMTP mail server: netDumbster accepts every mail and each is kept as an .eml file.
Imports System.IO
Imports netDumbster.smtp

Module MailServer
    ''' <summary>Arguments: port (default 2525), folder for the mails (default Mail beside the program).</summary>
    Sub Main(args() As String)
        Dim port = If(args.Length > 0, CInt(args(0)), 2525)
        Dim folder = Path.GetFullPath(If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Mail")))
        Directory.CreateDirectory(folder)
        Dim server = Configuration.Configure().WithAddress(Net.IPAddress.Loopback).WithPort(port).EnableMessageStore(True).Build()
        AddHandler server.MessageReceived,
            Sub(sender, e)
                Dim name = Path.Combine(folder, Date.Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".eml")
                File.WriteAllText(name, e.Message.Data)
                server.ClearReceivedEmail()
                Console.WriteLine("{0} from {1} to {2}: {3}", Path.GetFileName(name), e.Message.FromAddress, String.Join(", ", e.Message.ToAddresses.Select(Function(a) a.ToString)), e.Message.Headers("Subject"))
            End Sub
        Console.WriteLine("MailServer stand-in at smtp://127.0.0.1:" & port & ", mails in " & folder)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
