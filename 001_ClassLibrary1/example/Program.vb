' Does a COM caller's part for ManagedClass's four jobs and prints what it returns. App.config
' points the entreservice URL at the stand-in (stubs/entreservice).
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim Farm As New ClassLibrary1.ManagedClass
        Dim Command As String = If(args.Length > 0, args(0), "")
        If Command = "check" AndAlso args.Length = 2 Then
            Console.WriteLine(Farm.CheckPDAConnection(args(1)))
        ElseIf Command = "update" AndAlso args.Length = 3 Then
            Console.WriteLine(Farm.UppdatePDA(args(1), args(2), ""))
        ElseIf Command = "send" AndAlso args.Length = 5 Then
            Console.WriteLine(Farm.SendData(args(1), args(2), args(3), "", CInt(args(4))))
        ElseIf Command = "fetch" AndAlso args.Length = 8 Then
            Console.WriteLine(Farm.FetchData(args(1), args(2), args(3), args(4), args(5), CInt(args(6)), True, args(7)))
        Else
            Console.Error.WriteLine("usage: check DEVICEPATH | update FILE DEVICEPATH | send USER PASSWORD FILE FUNCTION" & vbLf &
                                    "     | fetch USER PASSWORD SENDFILE INFILE OUTFILE FUNCTION SAVEPATH")
            Return 2
        End If
        Return 0
    End Function
End Module
