Namespace SolbeLia.CustomWorks.ActivityService.Interfaces

    ''' <summary>
    ''' Defines the status a work flow activity may be in.
    ''' </summary>
    Public Enum ActivityState

        ''' <summary>
        ''' The specified activity task id could not be found.
        ''' It is either complete or does not exist.
        ''' </summary>
        NotFound

        ''' <summary>
        ''' The activity state is pending and has not started.
        ''' </summary>
        Pending

        ''' <summary>
        ''' The activity is in progress.
        ''' </summary>
        InProgress

        ''' <summary>
        ''' The activity has completed successfully.
        ''' </summary>
        Completed

        ''' <summary>
        ''' The activity has been aborted.
        ''' </summary>
        Aborted

        ''' <summary>
        ''' The activity has faulted with errors.
        ''' </summary>
        Faulted

    End Enum

End Namespace
