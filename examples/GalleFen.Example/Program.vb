' Logs in to a SmartIMS server, runs one SmartCommand on it and prints the rows:
'   GalleFen.Example.exe <server url> <user> <password> <database> "<sql with @Name#s markers>" [Name=value ...]
Module Program
    Function Main(args As String()) As Integer
        Dim socket = SmartIMSSocket.Instance
        socket.InitSocketInstance(args(0))
        If Not socket.Login(args(1), args(2), args(3)) Then
            Console.Error.WriteLine("Login refused.")
            Return 1
        End If
        Dim command As New SmartCommand(args(4))
        For Each parameter In args.Skip(5)
            command.SetParameter(parameter.Split("="c)(0), parameter.Substring(parameter.IndexOf("="c) + 1))
        Next
        Console.WriteLine(command.GenerateScript(command.SQL))
        Dim errors As New EldeNixErrMsgList
        Dim table = command.ExecuteDataTable(errors)
        Console.WriteLine(String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In table.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
        socket.Logout()
        If errors.Count > 0 Then Console.Error.WriteLine(errors.Text)
        Return errors.Count
    End Function
End Module
