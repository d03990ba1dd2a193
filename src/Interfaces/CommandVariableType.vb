Imports System.Runtime.Serialization
Namespace SolbeLia.CustomWorks.ActivityService.Interfaces

    ''' <summary>
    ''' Defines the different variable types that commands and their options can consume.
    ''' </summary>
    <DataContract> _
    Public Enum CommandVariableType

        ''' <summary>
        ''' Identitifer of the examined file.
        ''' </summary>
        <EnumMember> FileId

        ''' <summary>
        ''' Identitifer of the examined folder.
        ''' </summary>
        <EnumMember> FolderId

        ''' <summary>
        ''' Name of the examined file.
        ''' </summary>
        <EnumMember> FileName

        ''' <summary>
        ''' Name of the examined folder.
        ''' </summary>
        <EnumMember> FolderName

        ''' <summary>
        ''' Relative path to the examined folder.
        ''' </summary>
        <EnumMember> FolderPath

        ''' <summary>
        ''' Identitifer to the destination folder.
        ''' </summary>
        <EnumMember> DestinationFolderId

        ''' <summary>
        ''' Identitifer to the destination parent folder.
        ''' </summary>
        <EnumMember> DestinationParentFolderId

        ''' <summary>
        ''' Relative path to the destination folder.
        ''' </summary>
        <EnumMember> DestinationFolderPath

        ''' <summary>
        ''' Identifier of the examined file's parent folder.
        ''' </summary>
        <EnumMember> ParentFolderId

        ''' <summary>
        ''' Identifier for the state transition during a workflow.
        ''' </summary>
        <EnumMember> TransitionId

        ''' <summary>
        ''' Identifier to the current user.
        ''' </summary>
        <EnumMember> UserId

        ''' <summary>
        ''' Absolute path to the file.
        ''' </summary>
        <EnumMember> FilePath

        ''' <summary>
        ''' Name of the workflow state transitioning to.
        ''' </summary>
        <EnumMember> DestinationStateName

        ''' <summary>
        ''' Identifier to the worfklow state that is transitioning from.
        ''' </summary>
        <EnumMember> SourceStateId

        ''' <summary>
        ''' Identifier to the workflow state that is transitioning to.
        ''' </summary>
        <EnumMember> DestinationstateId

        ''' <summary>
        ''' Indicates that the selected object is a top level node (has no parents).
        ''' This can be used to know when adding top level nodes to other items such as BOM, labels, etc. It can also be used to skip already investigated nodes when performing tasks on the full assembly',
        ''' </summary>
        <EnumMember> IsTopNode

        ''' <summary>
        ''' Child object id, to be build with IsTopNode to know is added to BOM or label and to avoid duplication, etc.
        ''' </summary>
        <EnumMember> ChildFileId

        ''' <summary>
        '''  Parent object, to be used to know is added to BOM or label and to avoid duplication, etc.
        ''' </summary>
        <EnumMember> ParentFileId

        ''' <summary>
        '''  Current datacard id being populated
        ''' </summary>
        <EnumMember> DataCardId

        ''' <summary>
        '''  Current file active configuration
        ''' </summary>
        <EnumMember> ActiveConfigurationName

        ''' <summary>
        '''  Current file active configuration cardflag
        ''' </summary>
        <EnumMember> CardFlag

        ''' <summary>
        '''  Current datacard control ID
        ''' </summary>
        <EnumMember> CardControlId

        ''' <summary>
        '''  Name of a configuration
        ''' </summary>
        <EnumMember> ConfigurationName

        ''' <summary>
        ''' For version 3 command: id to be used in network sharing commands
        ''' </summary>
        <EnumMember> NetworkSharingLink

        ''' <summary>
        ''' current command string is passed on command card button ifd available
        ''' </summary>
        <EnumMember> CardButtonCommandString

        ''' <summary>
        ''' Absolute path to where the file currently is.
        ''' </summary>
        <EnumMember> DestinationFilePath

        ''' <summary>
        ''' Current file version being operated (most likely by a task or a command)
        ''' </summary>
        <EnumMember> FileVersion

        ''' <summary>
        ''' Old filename used by certain commands
        ''' </summary>
        <EnumMember> OldName

        ''' <summary>
        ''' New filename  used by certain commands
        ''' </summary>
        <EnumMember> NewName

        ''' <summary>
        ''' Id of a label used by a command
        ''' </summary>
        <EnumMember> LabelId

        ''' <summary>
        ''' Name of a label used by a command
        ''' </summary>
        <EnumMember> LabelName

        ''' <summary>
        ''' Flag that indicates label-based command should be processed recursively
        ''' </summary>
        <EnumMember> IsRecursiveLabel

    End Enum

End Namespace
