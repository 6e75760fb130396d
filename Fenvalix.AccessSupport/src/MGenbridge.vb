' Declares entry points of the native GBFUNC library and wraps them in an open and close pair that
' share module-level buffers. Each import uses the C calling convention and returns an integer
' status. Each one except GbOpen's file name writes its text into StringBuilder arguments supplied
' by the caller. OpenGB runs GbInit with the shared destination buffer, trims the selected path
' and calls GbOpen. CloseGB calls GbClose. The bInUse flag lets only one open happen until CloseGB
' runs, so callers should open before querying and close afterwards.
Imports System.Text
Imports System.Runtime.InteropServices


Module MGenbridge

#Region "Genbridge32 Functions"

    ''' <summary>
    ''' A StringBuilder argument is marshalled as a writable character buffer that is sized by its
    ''' capacity, so the native side can only write as much text as that capacity allows.
    ''' </summary>
    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbVersion(dest As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbInit(datatype As Integer, buffer_size As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbOpen(filename As String, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbConfig(Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbEventList(Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbIndiv(RecNo As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbName(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbRelative(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbEvent(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbEventDirect(index As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbExhibit(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbPrimExhibit(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbTagType(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbTagTypeDirect(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbCitation(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbSource(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbRepository(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbPlaces(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbPlacesDirect(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbTask(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbFlags(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbWitness(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbMiscellaneous(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function

    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbRecall(first As Integer, Dest As StringBuilder, aMessage As StringBuilder) As Integer
    End Function
    ''' <summary>
    ''' Closing takes only the message buffer, because no record data comes back from it.
    ''' </summary>
    <DllImport("GBFUNC.Dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Function GbClose(aMessage As StringBuilder) As Integer
    End Function

#End Region

    ''' <summary>
    ''' This shared destination buffer has a capacity of 15000, which equals iBufferSize as passed
    ''' to GbInit, so change both values together.
    ''' </summary>
    Public sbDest As New StringBuilder(15000)
    Public iBufferSize As Integer = 15000
    Public sbMessage As New StringBuilder(2000)
    ''' <summary>
    ''' Only a GbOpen call that returns 0 sets this flag, and only CloseGB clears it.
    ''' </summary>
    Public bInUse As Boolean = False

    Public Function OpenGB(filepath As String) As Boolean

        ' When a file is already open, the call is refused before any native call runs.
        If bInUse Then
            Return False
        End If

        ' A fresh message buffer is made for each open, so text left over from an earlier call is
        ' not kept.
        sbMessage = New StringBuilder(2000)
        ' The status that GbInit returns is ignored, so an open goes ahead even if initialization
        ' reports a problem.
        GbInit(1, iBufferSize, sbDest, sbMessage)

        ' The path is cut at its last underscore. For example, "C:\data\family_.pjc" has its
        ' underscore at index 14, so Remove(14, 5) leaves "C:\data\family".
        Dim iIdx As Integer = filepath.LastIndexOf("_")
        ' If there is no underscore, the user is warned and the method returns False. GbInit has
        ' already run at this point, and bInUse stays False.
        If iIdx < 0 Then
            MessageBox.Show("TMG project file was not selected (_.pjc)",
            "Selection Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        filepath = filepath.Remove(iIdx, filepath.Length - iIdx)

        ' The method succeeds only when GbOpen returns 0, and that same result becomes the in-use
        ' state.
        bInUse = (GbOpen(filepath, sbMessage) = 0)
        Return bInUse

    End Function

    Public Function CloseGB() As Boolean
        ' A fresh message buffer is made here too, so it receives only the text from the close.
        sbMessage = New StringBuilder(2000)
        Dim result As Integer = GbClose(sbMessage)
        ' The flag is cleared whatever GbClose reports, so a later OpenGB is never blocked by a
        ' close that failed.
        bInUse = False
        ' IIf returns an Object, which is converted to Boolean here. The result is True exactly
        ' when GbClose returns 0.
        Return IIf(result = 0, True, False)
    End Function

End Module
