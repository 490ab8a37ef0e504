''' <summary>
''' Writes the HTML of the cash in/out report, by bill, for the dates on the command line:
''' CashInOutExample yyyy-MM-dd yyyy-MM-dd [shopID]. The end date is not included. Without a shop
''' ID the report shows every shop that staff role 1 may see.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: CashInOutExample yyyy-MM-dd yyyy-MM-dd [shopID]")
            Return 1
        End If
        Dim startDate As Date = Date.ParseExact(args(0), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim endDate As Date = Date.ParseExact(args(1), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim shopID As Integer = If(args.Length > 2, CInt(args(2)), 0)

        Dim connectionString As String = Environment.GetEnvironmentVariable("POSBO_CONNECTION")
        If String.IsNullOrEmpty(connectionString) Then connectionString = "Server=localhost;Database=pos;User ID=posbo;Password=posbo;SslMode=None"
        Dim langPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "Language09.xml")

        Using cnn As New MySqlConnection(connectionString)
            cnn.Open()
            Dim report As New POSBackOfficeReport.BackOfficeReport()
            Console.WriteLine("<table>" & report.CashInOutReport("#cccccc", "#336699", 1, True, False, 0, 0,
                pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate), pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate),
                shopID, 0, 0, False, langPath, 1, cnn))
        End Using
        Return 0
    End Function

End Module
