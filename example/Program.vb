''' <summary>
''' The library's short example: connects to the server URL given on the command line, runs a
''' few calls and prints what comes back.
''' </summary>
Module Program

    Function Main(ByVal args_ As String()) As Integer
        ' Exactly three arguments are expected; any other count prints usage and exits with code
        ' 2.
        If args_.Length <> 3 Then
            Console.Error.WriteLine("usage: Example URL USERNAME PASSWORD")
            Return 2
        End If
        Dim connection As New Connection(args_(0), args_(1), args_(2))
        ' Most Connection calls below check the connection first, so Connect must come before
        ' them.
        connection.Connect()
        Console.WriteLine("Connected: " & connection.Connected)

        Dim version As ServerAPIVersion = connection.GetServerAPIVersion()
        Console.WriteLine("Server API version " & version.CurrentVersion & " (oldest supported " & version.MinSupportedVersion & ")")
        Dim options As DisplayOptions = connection.GetDisplayOptions()
        Console.WriteLine("Currency symbol " & options.CurrencySymbol & ", date format " & options.DateFormat)

        Dim first As New Account("Example Stoneworks")
        first.Notes = "Created by the example"
        Dim second As New Account("Example Kitchens")
        ' Duplicates are allowed, so the example can run again against the same server.
        Dim ids As New List(Of Integer) From {connection.CreateAccount(first, Nothing, True), connection.CreateAccount(second, Nothing, True)}
        ' CreateAccount returns the new id and also stores it on the Account object, which later
        ' steps rely on.
        Console.WriteLine("Created accounts " & String.Join(", ", ids))

        ' Because duplicates were allowed, repeated runs can list several accounts with this name.
        For Each account As Account In connection.GetAccounts("Example Stoneworks")
            Console.WriteLine("By name: " & account.AccountId & " " & account.AccountName & " (" & account.Notes & ")")
        Next
        For Each account As Account In connection.GetAccounts(ids)
            Console.WriteLine("By id: " & account.AccountId & " " & account.AccountName)
        Next

        second.AccountName = "Example Kitchens and Baths"
        ' CreateAccount cleared the update flags, so only changes made since then are candidates
        ' to send.
        connection.UpdateAccount(second, True)
        Console.WriteLine("Updated: " & connection.GetAccount(second.AccountId).AccountName)

        ' first.AccountId holds the id assigned by CreateAccount.
        connection.DeleteAccount(first.AccountId)
        ' The count reflects only the ids the server still returns after the delete.
        Console.WriteLine("Deleted " & first.AccountId & "; accounts left of the two: " & connection.GetAccounts(ids).Count)

        connection.Disconnect()
        Console.WriteLine("Connected: " & connection.Connected)
        Return 0
    End Function

End Module
