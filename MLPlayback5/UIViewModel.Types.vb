' Declares the delegate signatures, result and status codes, and the search-criteria structure
' that the rest of the UIViewModel partial class works with. Only types are defined here, with no
' members, state or logic.
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports GaldeLio.MLPlayback5.PlaybackEngineConstants
Imports System.Collections.Concurrent
Partial Public Class UIViewModel
    Inherits ViewModel.ViewModelBase

    Public Delegate Sub ViewportChangedEventHandler(sender As Object, e As EventArgs)

    Public Delegate Sub OnExportSelectionEventHandler(sender As Object, e As EventArgs)

    Public Delegate Sub SelectionChangedEventHandler(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Unlike the other three handlers, this one carries EngineEventArgs rather than plain
    ''' EventArgs.
    ''' </summary>
    Public Delegate Sub StatusChangeEventHandler(sender As Object, e As EngineEventArgs)


    Public Enum LoadLastUsedLogsResultEnum
        OK
        NoCatalogueFile
        CatalogueFileNotFound
        LoadCatalogueError
        NoDatabaseConnection
        LoadDatabaseError
        NoLogsFound
    End Enum

    Public Enum ReadSegmentReturnEnum
        OK
        NoMoreSegments
        CueTimeReached
        Failed
        FileNotFound
    End Enum

    ''' <summary>
    ''' Each Use flag says whether its matching date or time field applies. As a Structure,
    ''' assigning it copies every field.
    ''' </summary>
    Structure SearchParams
        Dim DateSearchType As DateSearchTypeEnum
        Dim StartDate As DateTime
        Dim EndDate As DateTime
        Dim StartTime As TimeSpan
        Dim EndTime As TimeSpan
        Dim UseStartDate As Boolean
        Dim UseEndDate As Boolean
        Dim UseStartTime As Boolean
        Dim UseEndTime As Boolean
        Dim EventType As [Event].EventTypeEnum
        Dim EventSubType As [Event].EventSubTypeEnum
        Dim Text As String
        Dim EpgProgrammeName As String
    End Structure

    ''' <summary>
    ''' Each value from NoLicense to NoProductKey has its own bit, for example Tampered is &amp;H10
    ''' = 16 and InvalidComputer is &amp;H20 = 32.
    ''' </summary>
    Public Enum PsLicenseEnum
        Ok = 0
        NoLicense = &H1
        Expired = &H2
        Tampered = &H10
        InvalidComputer = &H20
        WrongComputer = &H40
        TimeWarp = &H80
        InvalidFeaturesCode = &H100
        WrongFeaturesCode = &H200
        WrongProduct = &H400
        NoProductKey = &H1000

        ''' <summary>
        ''' At 999, Expiring lies outside the bit pattern of the other values.
        ''' </summary>
        Expiring = 999
    End Enum


    ''' <summary>
    ''' Numbering starts at 1, so a zero value matches no member.
    ''' </summary>
    Public Enum PlaybackEngineStatusEnum
        ItemStarted = 1
        ItemCued = 2
        ItemDiscarded = 3
        PlaybackStarted = 4
        PlaybackStopped = 5
        LoadDayStarted = 6
        LoadDayCompleted = 7
        EventPlaybackStarted = 8
        EventPlaybackStopped = 9
        EventsLoaded = 10
        LoadEventsStarted = 11
        LogOpened = 12
        EpgLoaded = 13
    End Enum

    Public Enum PlayStateEnum
        Stopped = 0
        Cued = 1
        Paused = 2
        Playing = 3
    End Enum

    ''' <summary>
    ''' None is 0 and the other values are the separate bits 1, 2 and 4.
    ''' </summary>
    Public Enum PlaybackMetadataItemTypeEnum
        None = 0
        Metadata = 1
        Silence = 2
        Hardware = 4
    End Enum

End Class
