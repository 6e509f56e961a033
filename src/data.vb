' Defines shared enums for line states, network state and image-server state, plus the interfaces
' that connect the core to the user interface. IView acts as the work list's timer synchronizer
' and event pump, and it also handles import choices and error messages.
Imports ValdaVio.TranslationLib

Public Enum LineTyp
    normal
    deleted
    added
    changed
    conflicted
End Enum


Public Enum NetworkState
    Online
    Offline
    ServerDown
End Enum


Public Enum BildServerState
    Normal
    Needed
    ''' <summary>
    ''' Because Failed is set explicitly to -1, Normal stays 0 and Needed stays 1.
    ''' </summary>
    Failed = -1
End Enum


Public Interface IView
    Inherits ComponentModel.ISynchronizeInvoke

    ''' <summary>
    ''' This enum is stored as a Byte and is returned together with a Boolean from
    ''' AskUserImportConflictChoice.
    ''' </summary>
    Enum ImportConflictOptions As Byte
        Overwrite
        AsNew
        Ignore
    End Enum

    Sub Start()

    Function UserSelectImportRecipes(ByVal importSpeicherung As KochbuchData, ByVal RezepteHash As IDictionary(Of String, Rezept), ByVal RezepteNamenHash As Dictionary(Of String, Rezept), importErrorMessages As String) As Tuple(Of List(Of Integer), List(Of Integer), Boolean)

    Sub SelectRecipes(ByVal recipeKeys As ICollection(Of Integer), Optional categoryKey As Integer = -2, Optional ensureVisible As Boolean = True)
    Function AskUserImportConflictChoice(ByVal rezeptÜberschreiben As Rezept, ByVal importRezept As Rezept) As Tuple(Of Boolean, ImportConflictOptions)
    Function AskClipboardImport() As Boolean

    Sub ErrorMessage(message As String, Optional caption As String = Nothing)
    Sub DoEvents()
End Interface


Public Interface ImportFileHandler
    Sub ImportFile(ByVal cookbook As KochbuchData)
End Interface
