Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports Utilities
Imports Utilities.Classes.Core
Imports Utilities.Events
Imports Utilities.Extensions
Imports Utilities.Imaging
Imports Utilities.OptionKeys

' Uses the library as the records program does: Example.exe server port
Module Program

    Sub Main(args As String())
        AppEvents.Initialize()
        Dim stateChanged = AppEvents.BrateNoEventAggregator.GetEvent(Of MarriageStateChanged)()
        ' The handler is subscribed before the Publish that follows, so the payload 3 is printed
        ' by it.
        stateChanged.Subscribe(Sub(state) Console.WriteLine("Event received:        MarriageStateChanged {0}", state), keepSubscriberReferenceAlive:=True)
        stateChanged.Publish(3)

        ' args(0) and args(1) are joined as "host,port", the form SqlClient's Data Source takes
        ' for a TCP port. With fewer than two arguments this line throws IndexOutOfRangeException.
        Repository.CreateConnectionString(args(0) & "," & args(1), "Records", "records", "secret")
        Console.WriteLine("Data Source:           {0}", New SqlConnectionStringBuilder(Repository.ConnectionInfo).DataSource)
        Try
            ' The script is read from a Data folder beside the executable. A SqlException from it
            ' is printed on one line, with line feeds turned into spaces, and the run goes on.
            Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Options.sql")))
            Console.WriteLine("Options table:         created")
        Catch ex As SqlException
            Console.WriteLine("Options table:         not created ({0})", ex.Message.Replace(vbLf, " "))
        End Try

        ' The library changes options but never adds one: the records program's database has them.
        Dim longTime = FormattingKeys.Instance.UseLongTimeFormat
        Dim resourcePath = AKeys(Of ResourceKeys).Instance.DocuProResourcePath
        ' For each key, any old row is dropped and a row with an empty value is inserted, so the
        ' options have a row for ChangeOptionsValue to change.
        For Each key In {longTime, resourcePath}
            Repository.Options.DeleteOptionRow(key)
            Execute("INSERT INTO Options (OptionKey, OptionValue) VALUES (@Key, '')", key)
        Next
        Repository.Options.ChangeOptionsValue("yes", longTime, "example")
        Console.WriteLine("Option {0}: {1}", longTime, Repository.Options(longTime))
        Repository.AuditUser = "example"
        Repository.Paths.DocurProResourcePath = "C:\Records\Resources\"
        Console.WriteLine("Resource path:         {0}", Repository.Paths.DocurProResourcePath)
        Console.WriteLine("Images folder:         {0}", Repository.Paths.SubPath("Images"))

        Console.WriteLine("Date 0316:             {0}", "0316".AutoFormatDate())
        Console.WriteLine("Time 8:37 pm:          {0}", "8:37 pm".AutoFormatTime())

        ' The 16 by 4 image has its left 8 columns (x 0 to 7) white and its right 8 columns black,
        ' so ToBitonal gets both colours.
        Dim drawing As New Bitmap(16, 4)
        drawing.SetResolution(96, 96)
        Using canvas = Graphics.FromImage(drawing)
            canvas.Clear(Color.Black)
            canvas.FillRectangle(Brushes.White, 0, 0, 8, 4)
        End Using
        Dim bitonal = drawing.ToBitonal()
        Console.WriteLine("Bitonal image:         {0}x{1} {2}", bitonal.Width, bitonal.Height, bitonal.PixelFormat)
        ' The bitonal image goes through AsArray, then BinaryTiffConverter.Convert, which gives a
        ' MemoryStream. ImageBase64Encoder.Encode turns that stream into the printed string.
        Console.WriteLine("Base64:                {0}", New ImageBase64Encoder().Encode(New BinaryTiffConverter(bitonal.AsArray()).Convert()))
    End Sub

    Private Sub Execute(sql As String, ParamArray keys As String())
        Using connection As New SqlConnection(Repository.ConnectionInfo), command As New SqlCommand(sql, connection)
            If keys.Length > 0 Then command.Parameters.AddWithValue("@Key", keys(0))
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

End Module
