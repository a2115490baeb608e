Namespace BrimeBex
''' <summary>
''' Shared texts of DwgData: the default block name and its wildcard, the first column name, the
''' zoom command and the log texts.
''' </summary>
Public Class cs_DwgData
    Public Const defaultBlock As String = ""
    ''' <summary>
    ''' Same text as ResourceStrings.WildcardAll.
    ''' </summary>
    Public Const defaultBlock_char As String = "*"
    ''' <summary>
    ''' ResourceStrings.EffectiveNameColumn returns this constant, so the block-name column text is
    ''' defined only here.
    ''' </summary>
    Public Const blockNameColumn As String = "Block Name"
    ''' <summary>
    ''' An AutoCAD command string: the leading "_." asks for the built-in English command, "_E"
    ''' picks its Extents option, and the trailing space ends the input like Enter.
    ''' </summary>
    Public Const zoomextend As String = "_.ZOOM _E "

    Public Const scanning As String = "Scanning block: "
    Public Const loadingbrefs As String = "Loading block references..."
    Public Const endloadingbrefs As String = "Block references loaded."
    ''' <summary>
    ''' Texts ending in ": " are prefixes: a block name, path or message is appended after them.
    ''' </summary>
    Public Const errorProcessingFile As String = "Error while reading the references of block: "
    Public Const addingbrefsclones As String = "Reading multileaders..."
    Public Const addedbrefsclones As String = "Multileaders read."
    Public Const dwgisopen As String = "The drawing is open in the editor."
    Public Const dwgnotopen As String = "The drawing is read in the background."
    Public Const dwgclosed As String = "Drawing closed."
    Public Const couldntsave As String = "Could not save the drawing: "
    Public Const exceptionError As String = "Error: "
    Public Const notmodified As String = "Not modified: "
    Public Const checkforattsync As String = "Checking the attributes for sync..."
    ''' <summary>
    ''' A prefix; the drawing's name follows it.
    ''' </summary>
    Public Const checkingfilemodified As String = "Applying changes to "
    ''' <summary>
    ''' Starts with a space because it is a suffix appended directly after a name.
    ''' </summary>
    Public Const modified As String = " (modified)"
    Public Const errorReloadingBref As String = "Error while reloading a block definition."
    Public Const errorUpdatingBref As String = "Error while updating block references."
    ''' <summary>
    ''' Prefix for the exception message.
    ''' </summary>
    Public Const getbrefattributesexception As String = "Error while writing block attributes: "
    Public Const ent_does_not_exist_in_dwg As String = "The object no longer exists in the drawing."
End Class
End Namespace
