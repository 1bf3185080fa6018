' A caller's use of AioFunc: save the Seedr address, sign in with email and password, and print the
' root folder. Usage: Example SEEDR_URL EMAIL PASSWORD
Imports AioFunc
Imports Newtonsoft.Json.Linq

Module Program
    Sub Main(args As String())
        If args.Length <> 3 Then
            Console.WriteLine("Usage: Example SEEDR_URL EMAIL PASSWORD")
            ' Exit code 2 marks wrong usage, and the failures below exit with 1.
            Environment.Exit(2)
        End If
        Dim settings As New SaveSettings()
        settings.GetSet_SeedrUrl = (True, args(0))

        ' Main is synchronous, so GetAwaiter().GetResult() blocks until the sign-in task ends and
        ' rethrows its exception unwrapped rather than as an AggregateException.
        Dim signIn = New SeedrImplement().AccessToken_From_EmailPass(args(1), args(2)).GetAwaiter().GetResult()
        Console.WriteLine(signIn.Message)
        If Not signIn.Success Then Environment.Exit(1)

        ' Folder id "0" asks for the root folder, using the access token that the sign-in
        ' returned.
        Dim root = New Seedr(signIn.accToken).ListContentsAsync("0").GetAwaiter().GetResult()
        If Not root.Status Then
            Console.WriteLine("Listing failed: " & root.ErrorMsg)
            Environment.Exit(1)
        End If
        ' Output holds the listing as JSON text, and its folders, files and torrents arrays are
        ' printed in that order.
        Dim listing As JObject = JObject.Parse(root.Output)
        For Each folder In listing("folders")
            Console.WriteLine($"[folder] {folder("name")}")
        Next
        For Each file In listing("files")
            Console.WriteLine($"[file]   {file("name")} ({file("size")} bytes)")
        Next
        For Each torrent In listing("torrents")
            Console.WriteLine($"[torrent] {torrent("name")}")
        Next
    End Sub
End Module
