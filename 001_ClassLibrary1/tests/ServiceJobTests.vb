Imports System.IO
Imports Xunit

' Needs the entreservice stand-in on the port in App.config, with the user farmer:secret, as
' test.sh starts it.
'
' Under Mono a library's settings come from the entry assembly's config file, and the test host's
' domain has no entry assembly. So each call is made by Caller, this test program's entry point,
' in a domain of its own, where App.config points the entreservice URL at the stand-in.
Module Caller
    Sub Main(ByVal Args As String())
        Dim Farm As New ClassLibrary1.ManagedClass()
        AppDomain.CurrentDomain.SetData("answer", If(Args(0) = "send",
            Farm.SendData(Args(1), Args(2), Args(3), "", CInt(Args(4))),
            Farm.FetchData(Args(1), Args(2), Args(3), Args(4), Args(5), CInt(Args(6)), CBool(Args(7)), Args(8))))
    End Sub
End Module

Public Class ServiceJobTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "farm-" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly SendFile As String = Folder & "pcinvit.txt"

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(SendFile, "rad 1" & vbCrLf & "rad 2" & vbCrLf & "rad 3" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Private Shared Function Run(ParamArray Args As String()) As String
        Dim Domain As AppDomain = AppDomain.CreateDomain("caller", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Domain.ExecuteAssembly(GetType(Caller).Assembly.Location, Args)
        Dim Answer As String = CStr(Domain.GetData("answer"))
        AppDomain.Unload(Domain)
        Return Answer
    End Function

    <Fact>
    Public Sub SendData_SavesAndReturnsTheReceipt()
        Dim Answer As String = Run("send", "farmer", "secret", SendFile, "12")

        Assert.Equal("Function 12: pcinvit.dat received, 3 lines", Answer)
        Assert.Equal(Answer, File.ReadAllText(Folder & "baweb.ret"))
        Assert.False(File.Exists(Folder & "baweb.err"))
    End Sub

    <Fact>
    Public Sub FetchData_SavesTheOutFileAndTheReceipt()
        Dim Answer As String = Run("fetch", "farmer", "secret", "uttag 2026", "in.dat", "out.dat", "7", "True", Folder)

        Assert.Equal("Function 7: in.dat received, 1 lines", Answer)
        Assert.Equal(Answer, File.ReadAllText(Folder & "out.dat"))
        Assert.Equal(Answer, File.ReadAllText(Folder & "baweb.ret"))
    End Sub

    <Fact>
    Public Sub AWrongPassword_AndNoReturnString()
        Assert.Equal("Error - wrong user or password", Run("send", "farmer", "wrong", SendFile, "12"))
        Assert.Equal("Error - wrong user or password", File.ReadAllText(Folder & "baweb.err"))
        Assert.False(File.Exists(Folder & "baweb.ret"))

        Assert.Equal("", Run("fetch", "farmer", "secret", "uttag", "in.dat", "out.dat", "7", "False", Folder))
        Assert.Equal("Function 7: in.dat received, 1 lines", File.ReadAllText(Folder & "out.dat"))
        Assert.False(File.Exists(Folder & "baweb.ret"))
    End Sub
End Class
