' Collects process-wide helpers: a BinaryFormatter round trip between an object graph and a byte
' array, lookups of the running assembly's folder and name and of the calling method, facts about
' the machine, and loading an image from disk. Byte2Type wraps Byte2Obj, catching its failures and
' reporting the message through result. MachineRam takes its unit from the Mem enum at the end,
' whose member order sets the scaling. The functions share no state, so they can be called in any
' order.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Imports ObvaRix.Misc.Extensions

Namespace Misc

    Public Module Functions

        <DebuggerHidden>
        Public Function Obj2Byte(ByVal o As Object) As Byte()
            Dim ms As New IO.MemoryStream
            Dim bf As New BinaryFormatter
            ' Nothing is caught here, so a type that cannot be serialized throws straight to the
            ' caller.
            bf.Serialize(ms, o)
            Return ms.ToArray
        End Function

        <DebuggerHidden>
        Public Function Byte2Obj(ByVal ba As Byte()) As Object
            Dim ms As New IO.MemoryStream
            Dim bf As New BinaryFormatter
            ms.Write(ba, 0, ba.Length)
            ' Deserialize reads from the current position, which after Write sits at the end of
            ' the stream.
            ms.Seek(0, IO.SeekOrigin.Begin)
            Return bf.Deserialize(ms)
        End Function

        <DebuggerHidden>
        Public Function Byte2Type(Of T As New)(ByVal ba As Byte()) As T
            Return Byte2Type(Of T)(ba, "")
        End Function

        <DebuggerHidden>
        Public Function Byte2Type(Of T As New)(ByVal ba As Byte(), ByRef result As String) As T
            Try
                ' The conversion from Object to T happens inside the Try, so a payload of another
                ' type also lands in the catch.
                Return Byte2Obj(ba)
            Catch ex As Exception
                result = ex.Message
                ' Gives Nothing for a reference T, or the default value for a value type.
                Return Nothing
            End Try
        End Function

        <DebuggerHidden>
        Public Function AppPath() As String
            ' Uses the assembly that holds this module, which can differ from the entry assembly
            ' read by AppName.
            Return IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        End Function

        <DebuggerHidden>
        Public Function AppName() As String
            Return IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetEntryAssembly.Location)
        End Function

        <DebuggerHidden>
        Public Function CurrentMethod(Optional ByVal StackOffset As Integer = 1) As String
            Try
                ' Offset 1 skips this function's own frame and names its caller; an offset past
                ' the top of the stack ends in the catch and gives "".
                Return New StackFrame(StackOffset, True).GetMethod().Name
            Catch ex As Exception
                Return ""
            End Try
        End Function

        <DebuggerHidden>
        Public Function MachineName() As String
            Return Environment.MachineName
        End Function

        <DebuggerHidden>
        Public Function MachineIPv4() As String
            Try
                ' Keeps the first IPv4 address in DNS order; an empty list or a lookup failure falls
                ' to the fixed string below.
                Return Net.Dns.GetHostEntry(Net.Dns.GetHostName).AddressList.Where(Function(address) _
                                                           address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).First.ToString
            Catch ex As Exception
                Return "00000000"
            End Try
        End Function

        <DebuggerHidden>
        Public Function MachineIPv6() As String
            Try
                ' Keeps the first link-local, multicast or site-local IPv6 address; a global IPv6
                ' address alone never matches.
                Return Net.Dns.GetHostEntry(Net.Dns.GetHostName).AddressList.Where(Function(address) (address.IsIPv6LinkLocal OrElse
                                                           address.IsIPv6Multicast OrElse
                                                           address.IsIPv6SiteLocal)).First.ToString
            Catch ex As Exception
                Return "00000000"
            End Try
        End Function

        <DebuggerHidden>
        Public Function MachineRam(Optional ByVal MemorySize As Mem = Mem.GB) As Decimal
            ' Total physical memory in bytes, scaled to the unit asked for: 8 bits to a byte, then
            ' 1024 between each byte unit.
            Dim bytes As Decimal = New Microsoft.VisualBasic.Devices.ComputerInfo().TotalPhysicalMemory
            If MemorySize = Mem.BIT Then Return bytes * 8
            ' The exponent is the unit's distance from BYTE: GB is 4, so 8589934592 bytes / 1024^3
            ' = 8.
            Return bytes / CDec(1024 ^ (MemorySize - Mem.BYTE))
        End Function

        <DebuggerHidden>
        Public Function InstrSet() As Integer
            Return If(Environment.Is64BitOperatingSystem, 64, 32)
        End Function

        <DebuggerHidden>
        Public Function OSName() As String
            Return Environment.OSVersion.ToString
        End Function

        <DebuggerHidden>
        Public Function LoadImage(ByVal fullPath As String) As Image
            'Load from File Folder

            If IO.File.Exists(fullPath) Then
                ' The caller owns the returned image, and FromFile keeps the file open until it is
                ' disposed.
                Dim img As Image = System.Drawing.Image.FromFile(fullPath)
                Return img
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' MachineRam relies on these values ascending from BIT = 0 and BYTE = 1, one step per
        ''' unit.
        ''' </summary>
        Public Enum Mem
            BIT
            [BYTE]
            KB
            MB
            GB
            TB
        End Enum

    End Module


End Namespace
