''' <summary>
''' Declares a contract of five operations, each taking file names, paths or user id and password
''' strings and returning a String, so implementations report every outcome to callers through that
''' returned text alone.
''' </summary>
Public Interface PDAKomm
    Function UppdatePDA(ByVal Myfile As String, ByVal MyPath As String, ByVal MyBes As String) As String
    Function CheckPDAConnection(ByVal MyPath As String) As String
    Function SendData(ByVal Userid As String, ByVal PassWord As String, ByVal SendFileName As String, ByVal Outfile As String, ByVal FunkNr As Integer) As String
    Function FetchData(ByVal Userid As String, ByVal PassWord As String, ByVal SendFile As String, ByVal InFile As String, ByVal Outfile As String, ByVal FunkNr As Integer, ByVal GetRetStr As Boolean, ByVal SavePath As String) As String
    Function SendFoder(ByVal Userid As String, ByVal PassWord As String, ByVal SendFile As String) As String
End Interface
