' Stand-in for the JalnoRex web service: HTTP on 127.0.0.1 (HttpListener). A GET answers with a
' discovery document whose SOAP binding WebSVCSoap points at the stand-in itself, so the proxy's
' Discover() sets its Url. A POST answers the SOAP calls that JalnoRex.WebSVC sends: IsOperational,
' GetData, SetData, GetBlob and SetBlob, each also as _Direct. Encrypted calls carry Simple3Des
' text under the key and seed given here, which must be those of the calling part. "LIVE" or
' "STAGING" picks the database; the SQL is translated as ModADO's SQL branch does it and runs
' through SqlClient on the SQL Server (stand-in) named here.
'
' Usage: mono JalnoRex.exe <port> <key> <seed> <sql server> <login> <password> <staging db> <live db> <reminders db>

Public Module JalnoRexProgram

    Private Const strServiceNamespace As String = "http://tempuri.org/"
    Private Const strSoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private oCryptography As Simple3Des
    Private strArguments() As String

    Public Sub Main(ByVal args() As String)
        If args.Length < 9 Then
            Console.Error.WriteLine("usage: JalnoRex.exe <port> <key> <seed> <sql server> <login> <password> <staging db> <live db> <reminders db>")
            Environment.Exit(2)
        End If
        strArguments = args
        oCryptography = New Simple3Des(args(1), args(2))
        Dim oListener As New HttpListener()
        oListener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        oListener.Start()
        Console.WriteLine("JalnoRex stand-in listening on http://127.0.0.1:" & args(0) & "/WebSVC.asmx")
        Do
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(oContext))
        Loop
    End Sub

    Private Sub Answer(ByVal oContext As HttpListenerContext)
        Dim intStatus As Integer = 200
        Dim strReply As String
        Try
            If oContext.Request.HttpMethod = "GET" Then
                Dim strAddress As String = oContext.Request.Url.GetLeftPart(UriPartial.Path)
                strReply = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                    "<discovery xmlns=""http://schemas.xmlsoap.org/disco/"">" &
                    "<soap address=""" & Security.SecurityElement.Escape(strAddress) & """ xmlns:q1=""" & strServiceNamespace & """ binding=""q1:WebSVCSoap"" xmlns=""http://schemas.xmlsoap.org/disco/soap/"" />" &
                    "</discovery>"
            Else
                Dim oCall As XElement
                Using oReader As New StreamReader(oContext.Request.InputStream, Encoding.UTF8)
                    oCall = XDocument.Parse(oReader.ReadToEnd()).Descendants(XName.Get("Body", strSoapNamespace)).Elements().First()
                End Using
                strReply = Envelope(Invoke(oCall))
            End If
        Catch ex As Exception
            intStatus = 500
            strReply = Envelope("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>")
        End Try
        Dim bReply() As Byte = Encoding.UTF8.GetBytes(strReply)
        oContext.Response.StatusCode = intStatus
        oContext.Response.ContentType = "text/xml; charset=utf-8"
        oContext.Response.ContentLength64 = bReply.Length
        oContext.Response.OutputStream.Write(bReply, 0, bReply.Length)
        oContext.Response.Close()
    End Sub

    Private Function Envelope(ByVal strBody As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & strSoapNamespace & """><soap:Body>" & strBody & "</soap:Body></soap:Envelope>"
    End Function

    ''' <summary>
    ''' Runs one SOAP call and gives its response element.
    ''' </summary>
    Private Function Invoke(ByVal oCall As XElement) As String
        Dim strMethod As String = oCall.Name.LocalName
        If strMethod = "IsOperational" Then Return Response(strMethod, "<IsOperationalResult>true</IsOperationalResult>")

        Dim blnEncrypted As Boolean = Not strMethod.EndsWith("_Direct") OrElse XmlConvert.ToBoolean(Argument(oCall, "blnUseCompressionEncryption"))
        Dim strEnvironment As String = Text(oCall, "strEnvironment", blnEncrypted)
        Dim strSource As String = Text(oCall, "strSource", blnEncrypted)
        Dim strBuilder As New SqlConnectionStringBuilder() With {
            .DataSource = strArguments(3), .UserID = strArguments(4), .Password = strArguments(5), .Pooling = False,
            .InitialCatalog = If(strEnvironment = "LIVE", strArguments(7), strArguments(6))}
        strSource = strSource.Replace("`cla-staging`.", "[" & strArguments(6) & "].dbo.")
        strSource = strSource.Replace("`cla-server`.", "[" & strArguments(7) & "].dbo.")
        strSource = strSource.Replace("`cla-reminders`.", "[" & strArguments(8) & "].dbo.")

        Using oConnection As New SqlConnection(strBuilder.ConnectionString)
            oConnection.Open()
            Select Case strMethod.Replace("_Direct", "")
                Case "GetData"
                    Dim dsResult As New DataSet()
                    Using oAdapter As New SqlDataAdapter(New SqlCommand(strSource.Replace("NOW()", "GETDATE()"), oConnection))
                        oAdapter.Fill(dsResult, Text(oCall, "strBinding", blnEncrypted))
                    End Using
                    Dim oWriter As New StringWriter()
                    Using oXml As XmlWriter = XmlWriter.Create(oWriter, New XmlWriterSettings() With {.OmitXmlDeclaration = True})
                        oXml.WriteStartElement(strMethod & "Result", strServiceNamespace)
                        dsResult.WriteXmlSchema(oXml)
                        dsResult.WriteXml(oXml, XmlWriteMode.DiffGram)
                        oXml.WriteEndElement()
                    End Using
                    Return Response(strMethod, oWriter.ToString())
                Case "SetData"
                    Dim oCommand As New SqlCommand(strSource.Replace("’", "`").Replace("NOW()", "GETDATE()"), oConnection)
                    Return Response(strMethod, "<" & strMethod & "Result>" & oCommand.ExecuteNonQuery() & "</" & strMethod & "Result>")
                Case "GetBlob"
                    Dim bData() As Byte = CType(New SqlCommand(strSource, oConnection).ExecuteScalar(), Byte())
                    Return Response(strMethod, "<" & strMethod & "Result>" & Convert.ToBase64String(bData) & "</" & strMethod & "Result>")
                Case "SetBlob"
                    Dim bData() As Byte = Convert.FromBase64String(Argument(oCall, "oSourceData"))
                    Dim oCommand As New SqlCommand(strSource.Replace("?", "@"), oConnection)
                    oCommand.Parameters.Add(New SqlParameter(Text(oCall, "strSourceField", blnEncrypted).Replace("?", "@"), SqlDbType.Image, bData.Length) With {.Value = bData})
                    oCommand.ExecuteNonQuery()
                    Return Response(strMethod, "<oSourceData>" & Convert.ToBase64String(bData) & "</oSourceData>")
            End Select
        End Using
        Throw New NotSupportedException("The JalnoRex stand-in has no method " & strMethod & ".")
    End Function

    Private Function Response(ByVal strMethod As String, ByVal strContent As String) As String
        Return "<" & strMethod & "Response xmlns=""" & strServiceNamespace & """>" & strContent & "</" & strMethod & "Response>"
    End Function

    Private Function Argument(ByVal oCall As XElement, ByVal strName As String) As String
        Return oCall.Element(XName.Get(strName, strServiceNamespace)).Value
    End Function

    Private Function Text(ByVal oCall As XElement, ByVal strName As String, ByVal blnEncrypted As Boolean) As String
        Dim strValue As String = Argument(oCall, strName)
        Return If(blnEncrypted, oCryptography.DecryptData(strValue), strValue)
    End Function

End Module
