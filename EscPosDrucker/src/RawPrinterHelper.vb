<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Ansi)>
Public Structure DOCINFO
    Public pDocName As String
    Public pOutputFile As String
    Public pDataType As String
End Structure

''' <summary>
''' Sends raw bytes to a printer through the spooler. OpenPrinter returns 0 when the printer cannot
''' be opened.
''' </summary>
Public Class RawPrinterHelper
    Public Declare Ansi Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As Long, ByVal pDefault As Long) As Integer
    Public Declare Ansi Function StartDocPrinter Lib "winspool.drv" Alias "StartDocPrinterA" (ByVal hPrinter As Long, ByVal Level As Integer, ByRef pDocInfo As DOCINFO) As Integer
    Public Declare Function StartPagePrinter Lib "winspool.drv" (ByVal hPrinter As Long) As Integer
    Public Declare Function EndPagePrinter Lib "winspool.drv" (ByVal hPrinter As Long) As Integer
    Public Declare Function EndDocPrinter Lib "winspool.drv" (ByVal hPrinter As Long) As Integer
    Public Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As Long) As Integer
    Private Declare Function WritePrinterBytes Lib "winspool.drv" Alias "WritePrinter" (ByVal hPrinter As Long, ByVal pBuf As Byte(), ByVal cdBuf As Integer, ByRef pcWritten As Integer) As Integer

    ''' <summary>
    ''' The print subs build their commands and text as one String and count it with Len, so each
    ''' character goes out as one code page 1252 byte.
    ''' </summary>
    Public Shared Function WritePrinter(ByVal hPrinter As Long, ByVal sBuffer As String, ByVal dwCount As Integer, ByRef dwWritten As Integer) As Integer
        Return WritePrinterBytes(hPrinter, Text.Encoding.GetEncoding(1252).GetBytes(sBuffer), dwCount, dwWritten)
    End Function
End Class
