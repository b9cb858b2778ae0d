Option Strict On
Imports TeltaLio.DraraDor.Ui.Grids
Imports TeltaLio.DraraDor
Imports System.Runtime.InteropServices
Namespace TeltaLio
#Region " Structures "
    ''' <summary>
    ''' Sequential layout keeps the eight 16-bit fields in declared order, matching the Win32
    ''' SYSTEMTIME layout used in platform invoke calls.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Structure SYSTEMTIME
        ''' <summary>
        ''' current year
        ''' </summary>
        Public year As Short
        ''' <summary>current month number in year 
        '''     (1-12 where 1=Jan, 2=Feb, 3=Mar,4=Apr,
        '''           5=May, 6=Jun, 7=Jul,8=Aug,
        '''           9=Sep, 10=Oct, 11=Nov, 12=Dec)
        '''            </summary>
        Public month As Short
        ''' <summary>current day of the week. 
        ''' 0 = Sunday
        ''' 1 = Monday
        ''' 2 = Tuesday
        ''' 3 = Wednesday
        ''' 4 = Thursday
        ''' 5 = Friday
        ''' 6 = Saturday
        ''' </summary>
        Public dayOfWeek As Short
        ''' <summary>current day of month number within month.</summary>
        Public day As Short
        ''' <summary>current hour number in 24 hour clock</summary>
        ''' <remarks>in range 0-23</remarks>
        Public hour As Short
        ''' <summary>current minute number in hour.</summary>
        ''' <remarks>In range 0-59</remarks>
        Public minute As Short
        ''' <summary>
        ''' Current second in the minute, in range 0-59.
        ''' </summary>
        Public second As Short
        ''' <summary>current milliseconds in second.</summary>
        ''' <remarks>In range 0-999 </remarks>
        Public milliseconds As Short
    End Structure
    ''' <summary>Status of allowed Blank values in a LimitedField PartSuffix
    '''  cfAllowBlankPartSuffix, cfNoBlankPartSuffix, cfRequireBlankSuffix</summary>
    Public Enum BlankTestEnum
        ''' <summary>
        ''' These values differ from FldFillEntry's BlankNotAllowed (8) and BlankAlwaysAllowed (16),
        ''' so the two enums cannot be converted into each other by a numeric cast.
        ''' </summary>
        BlankAlwaysAllowed = 1
        BlankNotAllowed = 2
    End Enum
    ''' <summary>
    ''' Every member except AnythingOk is a distinct power of two, so members can be combined with
    ''' Or and tested with And. AnythingOk (0) means no flag is set. There is no Flags attribute, so
    ''' ToString on a combined value gives a number.
    ''' </summary>
    Public Enum FldFillEntry
        AnythingOk = 0
        OneOrMore = 1
        EntirelyFull = 2
        MustBeInPopup = 4
        BlankNotAllowed = 8
        BlankAlwaysAllowed = 16
        MustBeBlank = 32
        MustPassValueTest = 64
    End Enum
    ''' <summary>
    ''' UI purpose of current Form
    ''' </summary>
    ''' <remarks>
    ''' Lookup is defined in vDataView module
    ''' </remarks>
    Public Enum GridType '(BSViewType)
        ''' <summary>
        ''' Unknown is 0, the value a new GridType variable holds.
        ''' </summary>
        Unknown
        EditGrid
        InputGrid
        Lookup
    End Enum
    Public Enum Direction
        ''' <summary>
        ''' None is 0, the default for the Direction field of the grid event argument classes.
        ''' </summary>
        None
        Up
        Right
        Down
        Left
    End Enum
    Public Enum Expand
        Inwards
        Outwards
    End Enum
    Public Enum Expression
        Automatic
        AllFields
        NoFields
        FieldsNamed
    End Enum
    Public Enum ScanAction
        ''' <summary>
        ''' AsIgnore is 0, so an unset ScanAction means scans are ignored.
        ''' </summary>
        AsIgnore                                'ScanAction is ignore
        AsData                                  'ScanAction is data collection
        AsFind                                  'ScanAction is find
        AsCompletion                            'Waiting for completion for scan
    End Enum

    Public Enum PopupStyle
        ''' <summary>
        ''' Explicit values 0 and 1; grdOnPopupEventArgs.PopupDesired uses this type.
        ''' </summary>
        TextBox = 0
        Lookup = 1
    End Enum

    ''' <summary>
    ''' Data to be synced from CF. One time enumeration may 
    '''  also include Usb/Wifi
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum SyncMethod
        ''' <summary>
        ''' TcpIp is 0, the default SyncMethod.
        ''' </summary>
        TcpIp
        Usb
        Email
        PickByMenu
    End Enum

    ''' <summary> Major type  for FL - corresponds to Column/field
    ''' selectiblity types
    ''' </summary>
    ''' <remarks>Proposed replacement for  ColumnLimit ValueTest</remarks>
    Public Enum ValTestEnum
        ''' <summary>
        ''' Numbering starts at 1, so a new ValTestEnum variable holds 0, which names no member.
        ''' These are sequential values, not flags: only MustBeInPopup (4) has the same value as its
        ''' FldFillEntry counterpart.
        ''' </summary>
        AnythingOk = 1
        OneOrMore = 2
        EntirelyFull = 3
        MustBeInPopup = 4
        MustBeBlank = 5
        MustPassValueTest = 6
    End Enum
    ''' <summary>
    ''' In order to be readable the names of enumeration values can't
    ''' be loo long and must be selective. Sometimes the full meaning of
    ''' an enumerateor
    ''' </summary>
    ''' <remarks>Augment explanations here and reference
    ''' from code.</remarks>
    Public Enum YncSortEnum
        ''' <summary>
        ''' Cancel is 0, the default value.
        ''' </summary>
        Cancel
        No
        Sort
        Yes
        Unknown
    End Enum
    ''' <summary>Selects whether full view or detail view should be passed
    ''' in a multicolumn D-grid.</summary>
    ''' <remarks>CurrentDisplay.LineItems is a trap Value. Use
    ''' instead  LydsgrdViews.LineItems</remarks>
    Public Enum CurrentDisplay
        ''' <summary>
        ''' The explicit values 0-3 keep stored or compared numbers stable if members are reordered.
        ''' </summary>
        All = 0  'non-multicolumn control or Parent size
        List = 1 'popup LookupList On the form Or selected DataView.lineItem.Count.
        Parent = 2 'size of the parent column will be returned.
        LineItems = 3 'Changed to LydsgrdViews.LineItems
    End Enum
    ''' <summary>Columns and Tables have Xinfo</summary>
    ''' <remarks>"Generic info" describes .H, .W, .T.</remarks>
    Public Enum TableColumnXInfo
        ''' <summary>
        ''' Numbering starts at 1, so 0 names no member.
        ''' </summary>
        fldType = 1
        fldDefault = 2
        fldLookup = 3
    End Enum
    Public Enum ColumnDisplayStyle
        Natural
        Columns1
        Columns2
        Columns3
        Columns4
        BasicList
    End Enum
    ''' <summary>Columns on an D-grid (of any type) have special Info</summary>
    ''' <remarks>SyncSort specifies Upper/lower.</remarks>
    Public Enum GridColumnXInfo
        ''' <summary>
        ''' Numbering starts at 1, so 0 names no member.
        ''' </summary>
        HeaderText = 1
        MappingName = 2
        Type = 3
        Width = 4
    End Enum
    ''' <summary>for vDayRec and vEvent</summary>
    ''' <remarks>Both of these will be disposed of.</remarks>
    Public Enum LocationAge
        ''' <summary>
        ''' Current is 0, the default value.
        ''' </summary>
        Current
        Prior
        Unknown
    End Enum
#End Region
End Namespace
