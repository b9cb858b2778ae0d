Option Strict On
Option Explicit On 
Namespace TeltaLio
''' <summary>
''' Marked not CLS-compliant because its public members expose UInt32, which is outside the CLS.
''' </summary>
<CLSCompliant(False)> _
Public Class MemoryInfo

    'Copied from the Early Bind CFNet Code.

#Region " Declarations "

    ''' <summary>
    ''' Snapshot that GlobalMemoryStatus fills in; every property reads this snapshot as of the last
    ''' Refresh, not live values.
    ''' </summary>
    Private _State As New MEMORYSTATUS
    ''' <summary>
    ''' Windows CE native call from CoreDll. ByRef passes the structure's address so the call can
    ''' write into it.
    ''' </summary>
    Public Declare Function GlobalMemoryStatus Lib "CoreDll.Dll" _
    (ByRef ms As MEMORYSTATUS) As Int32

    ' from winbase.h
    Public Declare Function GetSystemMemoryDivision Lib "CoreDll.Dll" _
        (ByRef lpdwStorePages As UInt32, _
        ByRef ldpwRamPages As UInt32, _
        ByRef ldpwPageSize As UInt32) As Int32


    ' MEMORYSTATUS
    ' from winbase.h (also in kfuncs.h)
    ' pass the address of this into GlobalMemoryStatus()
    Public Structure MEMORYSTATUS
        ''' <summary>
        ''' The eight 32-bit fields must stay in this order to match the native MEMORYSTATUS layout;
        ''' reordering or retyping them would scramble the values returned.
        ''' </summary>
        Dim dwLength As UInt32
        ''' <summary>
        ''' A percentage of memory in use, from 0 to 100; the other counts are bytes.
        ''' </summary>
        Dim dwMemoryLoad As UInt32
        Dim dwTotalPhys As UInt32
        Dim dwAvailPhys As UInt32
        Dim dwTotalPageFile As UInt32
        Dim dwAvailPageFile As UInt32
        Dim dwTotalVirtual As UInt32
        Dim dwAvailVirtual As UInt32
    End Structure

#End Region

#Region " Proerties "
    Public ReadOnly Property MemoryLoad() As UInt32
        Get
            Return _State.dwMemoryLoad
        End Get
    End Property

    Public ReadOnly Property TotalPhysical() As UInt32
        Get
            Return _State.dwTotalPhys
        End Get
    End Property

    Public ReadOnly Property AvailablePhysical() As UInt32
        Get
            Return _State.dwAvailPhys
        End Get
    End Property


    Public ReadOnly Property TotalPageFile() As UInt32
        Get
            Return _State.dwTotalPageFile
        End Get
    End Property

    Public ReadOnly Property AvailablePageFile() As UInt32
        Get
            Return _State.dwAvailPageFile
        End Get
    End Property

    Public ReadOnly Property TotalVirtual() As UInt32
        Get
            Return _State.dwTotalVirtual
        End Get
    End Property

    Public ReadOnly Property AvailableVirtual() As UInt32
        Get
            Return _State.dwAvailVirtual
        End Get
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Calls Refresh so the properties hold real figures as soon as the object exists.
    ''' </summary>
    Public Sub New()
        Refresh()
    End Sub

    ''' <summary>
    ''' Overwrites the whole snapshot; call it again before reading if current figures are needed.
    ''' </summary>
    Public Sub Refresh()
        Dim pageSize As UInt32
        Dim phyPages As UInt32
        Dim storagePages As UInt32
        Dim division As Int32 = GetSystemMemoryDivision(storagePages, phyPages, pageSize)

        _State.dwLength = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(GetType(MEMORYSTATUS)))
        GlobalMemoryStatus(_State)
    End Sub

    ''' <summary>
    ''' Formats the current snapshot, one field per line with raw numbers, without refreshing first.
    ''' MsgBox blocks until the user dismisses it.
    ''' </summary>
    Public Sub Show()
        Dim sb As New System.Text.StringBuilder
        sb.Append("Memory Load: " & _State.dwMemoryLoad.ToString & ControlChars.CrLf)
        sb.Append("Total Physical: " & _State.dwTotalPhys.ToString & ControlChars.CrLf)
        sb.Append("Avail Physical: " & _State.dwAvailPhys.ToString & ControlChars.CrLf)
        sb.Append("Total Page File: " & _State.dwTotalPageFile.ToString & ControlChars.CrLf)
        sb.Append("Avail Page File: " & _State.dwAvailPageFile.ToString & ControlChars.CrLf)
        sb.Append("Total Virtual: " & _State.dwTotalVirtual.ToString & ControlChars.CrLf)
        sb.Append("Avail Virtual: " & _State.dwAvailVirtual.ToString & ControlChars.CrLf)
        MsgBox(sb.ToString)
    End Sub


#End Region

End Class

End Namespace
