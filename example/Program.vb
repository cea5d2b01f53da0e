' Runs one public call of XDIconXT on a source (a local path or an http URL) and prints what it returns.
Module Program
    Function Main(args As String()) As Integer
        Dim xt As New XDIconXt.XDIconXT()
        ' With no arguments the selector is the empty string, which falls through to the usage
        ' text; each other case reads its operands from args by position.
        Select Case If(args.Length > 0, args(0), "")
            Case "list"
                For Each entry In xt.getfilelist(args(1))
                    ' Each listed entry is an array of fields, printed as one tab-separated row.
                    Console.WriteLine(String.Join(vbTab, entry))
                Next
            Case "size"
                Console.WriteLine(xt.getsrcfilesize(args(1)))
            Case "extract"
                Console.WriteLine(xt.xtractfile(args(1), args(2), args(3)))
            Case "offset"
                ' OFFSET and COMPSIZE are parsed as Long, so offsets beyond the Int32 range pass
                ' through.
                Console.WriteLine(xt.xtractfileoffset(args(1), args(2), CLng(args(3)), CLng(args(4)), args(5)))
            Case "chunks"
                Console.WriteLine(xt.GetFile1460(args(1), args(2), CLng(args(3)), CLng(args(4)), args(5)))
            Case Else
                Console.WriteLine("usage: list SOURCE | size SOURCE | extract SOURCE NAME FOLDER |")
                Console.WriteLine("       offset SOURCE NAME OFFSET COMPSIZE FOLDER | chunks SOURCE NAME OFFSET COMPSIZE FOLDER")
                Return 1
        End Select
        Return 0
    End Function
End Module
