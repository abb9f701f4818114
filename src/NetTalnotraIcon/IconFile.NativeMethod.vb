' Declares the packed binary layouts of an icon file's header, its directory entries, a bitmap
' info header and a four-byte pixel, for IconFile.ReadStructure and WriteStructure to convert to
' and from raw bytes.
Imports System.Runtime.InteropServices

Partial Public Class IconFile

    Protected Friend Class NativeMethod

        ''' <summary>
        ''' Pack 1 removes padding so the sizes match the file layout: 6 bytes here, 16 for
        ''' ICONDIRENTRY and 40 for BITMAPINFOHEADER.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure ICONDIR
            Public idReserved As Int16
            Public idType As Int16
            Public idCount As Int16
        End Structure

        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure ICONDIRENTRY
            Public bWidth As Byte
            Public bHeight As Byte
            Public bColorCount As Byte
            Public bReserved As Byte
            Public wPlanes As Int16
            Public wBitCount As Int16
            Public dwBytesInRes As Int32
            Public dwImageOffset As Int32
        End Structure

        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure BITMAPINFOHEADER
            Public biSize As Int32
            Public biWidth As Int32
            Public biHeight As Int32
            Public biPlanes As Int16
            Public biBitCount As Int16
            Public biCompression As Int32
            Public biSizeImage As Int32
            Public biXPelsPerMeter As Int32
            Public biYPelsPerMeter As Int32
            Public biClrUsed As Int32
            Public biClrImportant As Int32
        End Structure

        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure ArgbData
            ''' <summary>
            ''' Fields are declared in blue, green, red, alpha byte order, so a pixel's bytes map
            ''' onto them in that sequence.
            ''' </summary>
            Public B As Byte
            Public G As Byte
            Public R As Byte
            Public A As Byte
        End Structure

    End Class

End Class
