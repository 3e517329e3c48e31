Imports System.IO
Imports Framework

''' <summary>
''' The web site's part, and no more: a fresh shop database, one PayPal button, one product and the
''' Download e-mail; then one order taken for the e-mail address and name on the command line.
''' </summary>
Module Program
    ''' <summary>
    ''' Exit codes: 0 on success, 1 for missing arguments, 2 when the order is refused, 3 when no
    ''' e-mail arrives.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono Example.exe EMAIL NAME")
            Return 1
        End If
        ' Fixes the thread culture so the {4:C} price below always prints in US currency format,
        ' whatever the machine's settings.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")

        ' File.Delete does nothing when the file is absent, so a first run needs no special case.
        File.Delete("example.db")
        Dim conn As IDbConnection = CDataSrc.Default.Local.Connection
        Using cmd As IDbCommand = conn.CreateCommand()
            ' The whole schema script runs as a single command.
            cmd.CommandText = File.ReadAllText("Schema.sql")
            cmd.ExecuteNonQuery()
        End Using
        conn.Close()

        ' Any Return inside this block still disposes the receiver.
        Using mail As New Stubs.SmtpReceiver(25252)
            Dim button As New CButton()
            button.ButtonName = "Audio track"
            button.ButtonPaypalCode = "AUDIO10"
            button.ButtonPrice = 10D
            button.Save()

            Dim product As New CProduct()
            product.ProductName = "Morning Talk"
            product.ProductTypeId = EProductType.AudioTrack
            product.ProductLanguageId = ELanguage.English
            ' The button is saved first, and its ButtonId is read only after that save.
            product.ProductPaypalButtonId = button.ButtonId
            product.ProductIsActive = True
            product.Save()

            Dim download As New CEmailTemplate()
            download.TemplateId = EEmailTemplate.Download
            download.TemplateName = "Download"
            download.TemplateHasSubject = True
            download.TemplateSubject = "Your download: [ProductName]"
            download.TemplateIsHtml = True
            ' Doubled quotes put literal quote characters around the [PaymentUrl] tag, and each
            ' bracketed tag is one of the names listed in TemplateTags.
            download.TemplateBody = "<p>Dear [CustomerName], thank you for ordering [ProductName]. <a href=""[PaymentUrl]"">Pay here</a>.</p>"
            download.TemplateTags = "CustomerName, ProductName, PaymentUrl"
            download.Save()

            Dim order As COrder
            Try
                order = COrder.Create(product.ProductId, args(0), args(1), False)
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                Return 2
            End Try

            For Each o As COrder In New COrder().SelectSearch(args(0), Integer.MinValue, Integer.MinValue, Nothing)
                Console.WriteLine("Order {0}: {1} for {2} <{3}>, {4:C}", o.OrderId, o.ProductName, o.CustomerName, o.CustomerEmail, o.OrderPriceHistorical)
            Next
            Console.WriteLine("Pay: " & CConfig.BuyNow(order))

            ' A False result means no e-mail came in time, and the run ends with code 3.
            If Not mail.WaitFor(1, 5000) Then
                Console.Error.WriteLine("No e-mail arrived")
                Return 3
            End If
            Dim message As Stubs.SmtpMessage = mail.Messages(0)
            ' Splits the raw data on CRLF and keeps the first line starting with "Subject: ", and
            ' First throws if no such line exists.
            Dim subject As String = message.Data.Split(New String() {vbCrLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("Subject: "))
            Console.WriteLine("E-mail to {0}, {1}", String.Join(", ", message.Recipients), subject)
        End Using
        Return 0
    End Function
End Module
