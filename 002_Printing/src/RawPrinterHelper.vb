Imports System.Runtime.InteropServices

''' <summary>
''' Sends text as one raw document to a named printer through the Windows spooler API.
''' </summary>
Public Class RawPrinterHelper

    ''' <summary>
    ''' Sequential ANSI layout, in the field order of the spooler's level-1 document info. As a
    ''' class, it is passed by reference.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Private Class DOCINFOA
        Public pDocName As String
        Public pOutputFile As String
        Public pDataType As String
    End Class

    ''' <summary>
    ''' The A entry points take ANSI strings, matching CharSet.Ansi.
    ''' </summary>
    <DllImport("winspool.drv", EntryPoint:="OpenPrinterA", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function OpenPrinter(ByVal printerName As String, ByRef hPrinter As IntPtr, ByVal defaults As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", EntryPoint:="StartDocPrinterA", CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function StartDocPrinter(ByVal hPrinter As IntPtr, ByVal level As Integer, <[In]()> ByVal docInfo As DOCINFOA) As Integer
    End Function

    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function WritePrinter(ByVal hPrinter As IntPtr, ByVal bytes As Byte(), ByVal count As Integer, ByRef written As Integer) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function EndDocPrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns True when every byte of the UTF-8 text reached the printer.
    ''' </summary>
    Public Shared Function SendStringToPrinter(ByVal docName As String, ByVal printerName As String, ByVal text As String) As Boolean
        ' The text is sent as UTF-8 bytes.
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Dim hPrinter As IntPtr
        Dim written As Integer
        Dim sent As Boolean = False
        ' Each step runs only if the one before it succeeded. EndDocPrinter runs whenever a
        ' document was started, and ClosePrinter whenever the printer was opened, even after a
        ' failed write.
        If OpenPrinter(printerName, hPrinter, IntPtr.Zero) Then
            ' The RAW data type hands the bytes to the printer unchanged.
            If StartDocPrinter(hPrinter, 1, New DOCINFOA With {.pDocName = docName, .pDataType = "RAW"}) <> 0 Then
                ' A short write counts as failure.
                sent = WritePrinter(hPrinter, bytes, bytes.Length, written) AndAlso written = bytes.Length
                EndDocPrinter(hPrinter)
            End If
            ClosePrinter(hPrinter)
        End If
        Return sent
    End Function

End Class
