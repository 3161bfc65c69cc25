''' <summary>
''' Loads the settings, then prints the containers under the directory root and the users.
''' </summary>
Module Program
    Sub Main()
        Console.WriteLine("Directory root: " & New Configuration().Load().Root)
        For Each Item As ContainersListItem In New Containers().List()
            Console.WriteLine("{0,-20} {1,-20} {2}", Item.Type, Item.Name, Item.Path)
        Next
        For Each User As UsersListItem In New Users().List()
            Console.WriteLine("{0,-20} {1,-20} {2}", User.AccountName, User.Name, User.Path)
        Next
    End Sub
End Module
