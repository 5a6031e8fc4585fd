''' <summary>
''' Stand-in for the maker's art buyer web service, which can't be had here. It answers the SOAP 1.1
''' call GetBuyerWaitingList with the rows of WaitingList.xml, beside it, whose ARTCode and Type match.
''' </summary>
Public Module Program
    Const ServiceNamespace As String = "http://tempuri.org/"

    Sub Main(ByVal args() As String)
        Dim prefix As String = If(args.Length > 0, args(0), "http://localhost:8080/artbuyerservice/")
        Dim listener As HttpListener = Listen(prefix)
        Console.WriteLine("Art buyer stand-in listening on " & prefix)
        Serve(listener)
    End Sub

    Public Function Listen(ByVal Prefix As String) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add(Prefix)
        listener.Start()
        Return listener
    End Function

    Public Sub Serve(ByVal Listener As HttpListener)
        Do While Listener.IsListening
            Answer(Listener.GetContext())
        Loop
    End Sub

    Private Sub Answer(ByVal Context As HttpListenerContext)
        Dim request As New XmlDocument
        request.Load(Context.Request.InputStream)
        Dim artCode As String = request.GetElementsByTagName("ARTCode", ServiceNamespace)(0).InnerText
        Dim type As String = request.GetElementsByTagName("Type", ServiceNamespace)(0).InnerText

        Dim list As New DataSet
        list.ReadXml(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WaitingList.xml"))
        For Each row As DataRow In list.Tables(0).Select()
            If row("ARTCode") <> artCode OrElse row("Type") <> type Then row.Delete()
        Next
        list.AcceptChanges()

        Context.Response.ContentType = "text/xml; charset=utf-8"
        Using writer As XmlWriter = XmlWriter.Create(Context.Response.OutputStream)
            writer.WriteStartElement("soap", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/")
            writer.WriteStartElement("soap", "Body", "http://schemas.xmlsoap.org/soap/envelope/")
            writer.WriteStartElement("GetBuyerWaitingListResponse", ServiceNamespace)
            writer.WriteStartElement("GetBuyerWaitingListResult", ServiceNamespace)
            list.WriteXmlSchema(writer)
            list.WriteXml(writer, XmlWriteMode.DiffGram)
            writer.WriteEndDocument()
        End Using
        Context.Response.Close()
    End Sub
End Module
