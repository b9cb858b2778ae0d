Option Strict On
Option Explicit On 

'-----------------------------------------------------------------------
' STANDARD CONVENTIONS
' Function names defined with Capitalized First Letter
' Variable names defined with all lower case first letter
'-----------------------------------------------------------------------
' NAMING CONVENTION:  Hungarian notation, first use 1-3 letter
' type prefix (lower case), then meaningful name, either single word
' (capitalized first letter) or two or three words 
' separated by underbar
'-----------------------------------------------------------------------
' PREFIX    TYPE
'  tab      tab control type
'  t        structure
'  rg       array (rg = range)
'  dlg      dialog (modal)
'  dl       dialog (modeless)
'  fr       child frame
'  frm      form
'  str      string
'  u        unsigned numeric
'  p        pointer
'  n        integer
'  h        handle
'  b        boolean
'  by       byte
'  wp       16-bit Windows message param (LOWORD)
'  lp       32-bit Windows message param (LPARAM)
'  i        index
'  ix       index of intrinsic or custom control array
'  x,y      x or y coordinate value
'  v        generic (Variant) variable type
'-----------------------------------------------------------------------
' SCOPE PREFIX:  Use complete words, first letter capitalized.

Namespace QuariTra
''' <summary>
''' bsPanel, bslabel, bsHScrollbar and bsVScrollbar subclass the standard Panel, Label and scrollbar
''' controls without adding or overriding anything, so each behaves exactly like its base control.
''' TimerStateClass is a plain holder of public fields that lets a System.Threading.Timer and the
''' code around it share one state object.
''' </summary>
Public Class bsPanel
    Inherits Panel
    '------------------------------------------------------
    'This panel class only uses sleight of hand for VISUAL BASIC development
    'The real panels will be inserted as part of the ASSEMBLY MANIFESTS for 
    'release. They will be FULLY populated with the proper controls as specified.
    'BUT DO NOT DELETE these controls from this source. These controls are needed
    'for developer convenience IN VISUAL BASIC, Panels like ctl359Panel need to be
    'present for developer convenience IN VISUAL BASIC
End Class
''' <summary>
''' Adds no members, so every Label property and event applies unchanged.
''' </summary>
Public Class bslabel
    Inherits Label
End Class
''' <summary>
''' Declares no members; all scrolling behavior comes from HScrollBar.
''' </summary>
Public Class bsHScrollbar
    Inherits HScrollBar
    '------------------------------------------------------
    'These controls are particular recreations of some of the
    'PSION 7c scrollbars that I like. ( I figure them out once from Binary Reflector)
    'They are called "ClassInterop1_NET" & are in Panel.Controls collection
End Class
''' <summary>
''' Declares no members; all scrolling behavior comes from VScrollBar.
''' </summary>
Public Class bsVScrollbar
    Inherits VScrollBar
End Class
''' <summary>
''' Has only public fields and no locking. When it is passed as timer state it is read from a
''' thread-pool thread, so writers and readers must coordinate themselves.
''' </summary>
Class TimerStateClass
    'This class appears in both ISpinDial & IkeTimer classes
    Public SomeValue As Integer
    ''' <summary>
    ''' Keeps the timer with its state, so any code holding this object can reach the timer.
    ''' </summary>
    Public TimerReference As System.Threading.Timer
    ''' <summary>
    ''' Defaults to False; only code outside this class sets or reads it.
    ''' </summary>
    Public TimerCanceled As Boolean

End Class
End Namespace
