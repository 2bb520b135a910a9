''' <summary>
''' Does the job engine's part: reads the job file named on the command line, as the job panel saves
''' it, and invokes it with a new engine context.
''' </summary>
Module RunJob
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: RunJob <job file>")
            Return 2
        End If
        Statics.PrintableReportService = New RennoVel.PrintableReportService()
        Dim job = IO.File.ReadAllText(args(0)).SydadexDeserialize(Of EngineAction)()
        job.Invoke(New EngineContext())
        Console.WriteLine($"{job}: done")
        Return 0
    End Function
End Module
