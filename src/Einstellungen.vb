''' <summary>
''' Holds the program's settings as public fields grouped under banner comments, whose trailing
''' notes give default values. The class sets nothing itself, so strings and arrays start as
''' Nothing, Booleans as False and Integers as 0. In the shown code the tagging module reads only
''' MKVToolNixPath and several Tagging fields, through Einst, to find the MKVToolNix executables,
''' choose which attachments to replace and decide whether file times are kept.
''' </summary>
Friend Class Einstellungen
    '###########################################################################################
    'INIETXT
    '###########################################################################################
    '###########################################################################################
    'SETUP
    '###########################################################################################
    'Folder_Ignore							name=*trailer*
    '###########################################################################################
    'FILENAME
    '###########################################################################################
    Public FileBackdrop As String                   '= fanart-hd##[FileStackA].jpg
    ''' <summary>
    ''' The defaults noted for these file names are patterns with placeholder markers; nothing in
    ''' this class expands them.
    ''' </summary>
    Public FileCover As String                      '= poster-hd##[FileStackA].jpg
    Public FileMovieSetPoster As String          '= moviesetposterA#[FileStackA].jpg
    Public FileMovieSetFanart As String             '= moviesetfanartA#[FileStackA].jpg
    Public FileNfo As String                        '= [FileStackA].nfo

    Public File_MissingEpisode_Search As Boolean   '=ja
    Public File_MissingEpisode_Exportfile As String '= MissingEpisode.txt

    Public FolderSeason As String                   '= Season##
    Public FolderSeasonSpecial As String            '= Season00
    Public FolderIgnore As String                   '= *trailer*"
    '###########################################################################################
    'RENAME_FILE
    '###########################################################################################
    Public RenameMovie As String                    '= [TITLE] ([YEAR])
    Public RenameTvShow As String                   '= [TITLE] S[##SEASON]E[##EPISODE]
    Public RenameTvShowEpisodeChar As String        '= [a-z]
    Public RenameFiles As Boolean                   '=false
    '###########################################################################################
    'MPLINKS
    '###########################################################################################
    Public ImageMovieCover As Boolean               '= ja
    Public ImageMovieBackdrop As Boolean            '= ja
    Public ImageClearLogo As Boolean                '= nein
    Public ImageClearArt As Boolean                 '= nein
    Public ImageMovieSetPoster As Boolean           '= nein
    Public ImageMovieSetFanart As Boolean           '= nein
    Public ImageMovieDisc As Boolean                '= nein
    Public ImageTvShowFanart As Boolean
    Public ImageTvShowPoster As Boolean
    Public ImageTvShowBanner As Boolean
    Public ImageTvShowEpisode As Boolean
    Public ImageTvShowSeasonPoster As Boolean
    Public ImageResize As Boolean                   '= nein
    ''' <summary>
    ''' Width, height and quality have no noted defaults and read 0 until assigned.
    ''' </summary>
    Public ImageResizeWidth As Integer
    Public ImageResizeHeight As Integer
    Public ImageResizeQuality As Integer
    '###########################################################################################
    'PODCAST
    '###########################################################################################
    '###########################################################################################
    'TAGGING
    '###########################################################################################
    Public MKVToolNixPath As String                 '= MKVToolNix
    ''' <summary>
    ''' When True, SetMKVTagFile records creation, access and write times before editing and sets
    ''' them back after the second mkvpropedit run; errors while restoring are ignored.
    ''' </summary>
    Public TaggingKeepFileDate As Boolean           '= false
    Public TaggingUseSeasonPoster As Boolean        '= false
    Public TaggingUseSeasonBanner As Boolean        '= false
    ''' <summary>
    ''' Governs both halves of image handling in SetMKVTagFile: deleting existing .png, .jpg and
    ''' .jpeg attachments and adding new images, including every Files_Season entry whatever its
    ''' extension.
    ''' </summary>
    Public TaggingSaveImages As Boolean             '= false
    ''' <summary>
    ''' Likewise for NFO: deletes attachments whose name contains .nfo and adds .nfo files from the
    ''' episode and movie lists.
    ''' </summary>
    Public TaggingSaveNFO As Boolean                '= false
    ''' <summary>
    ''' Adds only the global tags option; the XML file is written beside the video and deleted again
    ''' either way.
    ''' </summary>
    Public TaggingSaveTAG As Boolean                '= false
    ''' <summary>
    ''' Milliseconds slept after each mkvpropedit run before UI messages are pumped; the noted
    ''' default of 5 means 5 ms.
    ''' </summary>
    Public TaggingWaitAfterTag_MS As Integer        '= 5
    '###########################################################################################
    'CHAPTER
    '###########################################################################################
    Public ChapterGrabChapter As Boolean            '= true
    Public ChapterMaxDifferenceSeconds As Integer   '= 30
    '###########################################################################################
    'MEDIAINFO
    '###########################################################################################
    '###########################################################################################
    ' FILE_EXTENSION
    '###########################################################################################
    Public FileIgnoreStrings As String
    ''' <summary>
    ''' Each noted extension keeps its leading dot, the form Path.GetExtension returns.
    ''' </summary>
    Public FileExtensions() As String               '= .avi,.mpg,.mp4,.mov
    '###########################################################################################
    Public Download_Images As Boolean
    Public UseIMDB As Boolean
    Public Language As String

End Class
