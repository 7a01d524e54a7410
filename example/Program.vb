''' <summary>
''' Runs cls_PELNOTRA in DEMO mode, passing the first command-line argument as the file path or an
''' empty string when there is none. It prints the loaded settings when read succeeds, otherwise
''' ErrMsg.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim clsPelnotra As New Pelnotra.cls_PELNOTRA
        clsPelnotra.DEMO = True

        If clsPelnotra.read(If(args.Length > 0, args(0), "")) Then
            Console.WriteLine("会社CD: " & clsPelnotra.会社CD)
            Console.WriteLine("ライセンス: " & clsPelnotra.ライセンス)
            Console.WriteLine("ConnectionString: " & clsPelnotra.ConnectionString)
            Console.WriteLine("端末No: " & clsPelnotra.端末No)
            Console.WriteLine("AppName: " & clsPelnotra.AppName)
        Else
            Console.WriteLine(clsPelnotra.ErrMsg)
        End If
    End Sub
End Module
