' Connects through the ODBC DSN that run.sh makes and prints what a caller of the library gets.
Module Program
    Sub Main()
        Dim db As New DbServicesAdo.clsDB
        db.Initialize(Environ("DBSERVICES_DSN"), Environ("DBSERVICES_USER"), Environ("DBSERVICES_PASSWORD"))
        Console.WriteLine("DBMS: " & db.DBMS_Name & " " & db.DBMS_Version)
        Console.WriteLine("Database: " & db.DBName)
        Console.WriteLine("DSN: " & db.DSN)
        Console.WriteLine("User: " & db.SecurityManager.CurrentUserProfile.User.user_name)
        db.CloseDB()
    End Sub
End Module
