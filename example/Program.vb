Imports System.Drawing
Imports System.IO
Imports Net.Talnotra.Icon
Imports Net.Talnotra.PlusIcon.Build

' Builds the recommended icon from one image, then lists what IconFile reads back.
' Usage: IconExample.exe <image path> <.ico path>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: IconExample.exe <image path> <.ico path>")
            Return 2
        End If

        Using source As New Bitmap(args(0)), builder As New IconResourceBuilder()
            builder.SetBitmapResource(source)
            builder.SaveToIcon(args(1))
        End Using

        Using stream As New FileStream(args(1), FileMode.Open, FileAccess.Read)
            For Each resource As IIconResource In IconFile.FromStream(stream).Resources
                Console.WriteLine("{0}x{1} {2} {3}", resource.Image.Width, resource.Image.Height, resource.ColorCount, resource.GetType().Name)
            Next
        End Using
        Return 0
    End Function

End Module
