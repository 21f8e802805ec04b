Imports System.Runtime.InteropServices

Imports tine

Public Class Form1

#Region "object definitions"
    ' Property indexes must be identical with the indexes returned
    ' by GetPropertyId() 
    Const PRP_SINE As Integer = 1
    Const PRP_AMPLITUDE As Integer = 2
    Const PRP_FREQUENCY As Integer = 3
    Const PRP_PHASE As Integer = 4
    Const PRP_NOISE As Integer = 5
    Const PRP_INFO As Integer = 6

    ' Total number of devices supported (indexes start at 0)
    Const NUM_DEVICES As Integer = 10

    ' Total number of data values per device 
    Const NUM_VALUES As Integer = 1024 * 8

#End Region

#Region "global variables"
    ' global data buffer for demo client 
    Dim sinbuf(NUM_DEVICES - 1, NUM_VALUES - 1) As Single
    ' global object to tag a Sine reply 
    Dim tts As tine.TTaggedStruct
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Structure SineInfo
        Dim amplitude As Single
        Dim frequency As Single
        Dim noise As Single
        Dim phase As Single
        Dim numberCalls As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Dim description() As Char
    End Structure
    ' global data table to store sine device parameters 
    Dim sineInfoTable(NUM_DEVICES - 1) As SineInfo
    ' global command dispatcher 
    Dim myeqm As TEquipmentModule
#End Region

    Public Function sineqm(ByVal dev As String, ByVal prp As String, _
            ByVal dout As tine.TDataType, ByVal din As tine.TDataType, ByVal acc As UInt16, _
            ByVal eqm As tine.TEquipmentModule) As Integer

        Dim err, devnr As Integer
        Dim ampl As Single
        Dim i1 As Integer
        Dim amplitudes(NUM_DEVICES) As Single
        devnr = eqm.GetDeviceNumber(dev, prp)
        Dim prpndx As Integer = eqm.GetPropertyId(prp)

        ' The switch() statement checks for the standard property "Sine"
        Select Case prp
            Case "Sine"
                err = tine.Error.BAD_ACCESS
                If (acc And CType(Access.Write, UInt16)) = 0 Then
                    err = dout.PutData(sinbuf, devnr, NUM_VALUES, 0)
                    sineInfoTable(devnr).numberCalls += 1
                End If
                Return err
        End Select

        ' Since all property names may be translated into indexes by 
        ' calling GetPropertyId(), we may use a jump table constructed 
        ' with select case to go reading values. 
        Select Case prpndx
            Case PRP_SINE
                err = tine.Error.BAD_ACCESS
                If (acc And CType(Access.Write, UInt16)) = 0 Then
                    err = dout.PutData(sinbuf, devnr, NUM_VALUES, 0)
                    sineInfoTable(devnr).numberCalls += 1
                End If

            Case PRP_AMPLITUDE
                ' set a new amplitude if input data are present
                If (din.GetDataArrayLength > 0) Then
                    If (acc And CType(Access.Write, UInt16)) = 0 Then
                        err = tine.Error.BAD_ACCESS
                        Exit Select
                    End If
                    err = din.GetData(ampl)
                    If (err = tine.Error.NONE) Then
                        sineInfoTable(devnr).amplitude = ampl
                    Else
                        Exit Select
                    End If
                End If

                ' netpack does not support built-in C type packing so
                ' we have to construct arrays differently 
                If (dout.GetDataArrayLength > 0) Then
                    For i1 = 0 To NUM_DEVICES - 1
                        amplitudes(i1) = sineInfoTable(i1).amplitude
                        err = dout.PutData(amplitudes, NUM_DEVICES, devnr)

                        If err <> tine.Error.NONE Then
                            Exit Select
                        End If
                    Next
                End If

            Case PRP_INFO
                If din.GetDataArrayLength > 0 Then
                    If (acc And CType(Access.Write, UInt16)) = 0 Then
                        err = tine.Error.BAD_ACCESS
                        Exit Select
                    End If
                    If din.GetDataFormat <> DataFormat.BClass Then
                        err = tine.Error.INV_DATA_FORMAT
                        Exit Select
                    End If
                    If din.GetDataTag.CompareTo("SineInfo") <> 0 Then
                        err = tine.Error.INV_DATA_TAG
                        Exit Select
                    End If

                    Dim tsi As SineInfo
                    err = din.GetData(tsi)

                    If err <> tine.Error.NONE Then
                        Exit Select
                    End If

                    sineInfoTable(devnr).amplitude = tsi.amplitude
                    sineInfoTable(devnr).frequency = tsi.frequency
                    sineInfoTable(devnr).phase = tsi.phase
                    sineInfoTable(devnr).noise = tsi.noise

                End If

                If dout.GetDataArrayLength > 0 Then
                    If dout.GetDataFormat <> DataFormat.BClass Then
                        err = tine.Error.INV_DATA_FORMAT
                        Exit Select
                    End If
                    If dout.GetDataTag <> "SineInfo" Then
                        err = tine.Error.INV_DATA_TAG
                        Exit Select
                    End If
                    If dout.GetDataArrayLength > NUM_DEVICES Then
                        dout.SetDataArrayLength(NUM_DEVICES)
                    End If
                    err = dout.PutData(sineInfoTable, NUM_DEVICES, devnr)
                End If

            Case Else
                err = tine.Error.PROP_NOT_DEFINED
        End Select

        Return err
    End Function

    Public Sub updateSine(ByVal devnr As Integer)
        Dim cpt As Integer
        Dim k As Integer
        Dim ampl As Single
        Dim freq As Single
        Dim noise As Single
        Dim phase As Single
        freq = sineInfoTable(devnr).frequency
        noise = sineInfoTable(devnr).noise
        phase = sineInfoTable(devnr).phase
        ampl = sineInfoTable(devnr).amplitude
        ' The phase shifts the sine by whole samples, wrapped into the buffer.
        Dim shift As Integer = (CInt(phase) Mod NUM_VALUES + NUM_VALUES) Mod NUM_VALUES
        ' fill a new buffer 
        For cpt = 0 To NUM_VALUES - 1
            k = (cpt + shift) Mod NUM_VALUES
            sinbuf(devnr, k) = Rnd() * noise + Math.Sin(freq * cpt * 6.2832 / 1024) * ampl
        Next cpt
    End Sub

    Public Sub sinbkg()
        Dim devnr As Integer
        For devnr = 0 To NUM_DEVICES - 1
            updateSine(devnr)
        Next devnr
    End Sub

    Public Sub sinini()
        Dim s As String
        For i As Integer = 0 To NUM_DEVICES - 1
            sineInfoTable(i).amplitude = 256
            sineInfoTable(i).frequency = 1
            sineInfoTable(i).phase = 0
            sineInfoTable(i).noise = 5
            sineInfoTable(i).description = New Char(63) {}
            s = "Sine device " + Str(i) + " at your service"
            For j As Integer = 0 To Len(s) - 1
                sineInfoTable(i).description(j) = s.Chars(j)
            Next j
        Next i
    End Sub

    Public Sub sinexi()
        Console.WriteLine("server stopping")
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' initialize the API 
        TKernel.InitializeServer()

        ' tag our structure so it can be read and displayed by clients 
        tts = New tine.TTaggedStruct(sineInfoTable)
        ' Create an equipment module to handle all messages 
        ' (even the ones we do not support).
        Dim equipmentModuleName As String
        equipmentModuleName = "SINEQM"
        myeqm = New TEquipmentModule("", equipmentModuleName, 0, _
                New TEquipmentModule.CallHandler(AddressOf sineqm), _
                New TEquipmentModule.FcnDispatch(AddressOf sinini), _
                New TEquipmentModule.FcnDispatch(AddressOf sinbkg), 1000, _
                New TEquipmentModule.FcnDispatch(AddressOf sinexi))

        ' finally, start all activities
        TKernel.StartServices()

    End Sub

End Class
