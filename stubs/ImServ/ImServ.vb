' Stand-in for the export program IM_SERV.EXE, which can't be had here. It does no export: it
' appends the argument line that the service gave it to imserv.txt in its working folder and
' exits 0.
Module ImServ
    Function Main(ByVal args() As String) As Integer
        File.AppendAllText("imserv.txt", Join(args, " ") & Environment.NewLine)
        Return 0
    End Function
End Module
