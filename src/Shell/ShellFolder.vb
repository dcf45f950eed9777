' Holds two groups of GUID strings as compile-time constants: names prefixed CLSID in the CLSIDs
' region, and unprefixed names in the KnownFolderIDs region. Only constants are declared, so
' callers read ShellFolder.Name directly and no instance carries state. The values are lowercase
' 8-4-4-4-12 hex groups without braces, so text compared against them must first be brought into
' that form, or both sides parsed with Guid.Parse, before equality can match. Being Const, the
' values are copied into calling code at compile time, so an edited value reaches callers only
' once they are rebuilt.
Namespace Shell
    ''' <summary>
    ''' Constants are implicitly Shared, so they are read as ShellFolder.Name, or unqualified after
    ''' an Imports of this class.
    ''' </summary>
    Public Class ShellFolder
#Region "CLSIDs"
        ''' <summary>
        ''' A Const String can serve as a Select Case label, and under the default Option Compare
        ''' Binary such a match is case-sensitive. An input of
        ''' "D20EA4E1-3957-11D2-A40B-0C5020524153" therefore falls past this label unless it is
        ''' lowercased first.
        ''' </summary>
        Public Const CLSIDAdministrativeTools As String = "d20ea4e1-3957-11d2-a40b-0c5020524153"
        Public Const CLSIDAdobeAcrobatReader As String = "ac76ba86-7ad7-1033-7b44-a81200000003"
        Public Const CLSIDAppleSoftwareUpdate As String = "6956856f-b6b3-4be0-ba0b-8f495be32033"
        ''' <summary>
        ''' Six constants in this region end in -08002b30309d: this one, CLSIDControlPanelIconsView,
        ''' CLSIDMyComputer, CLSIDMyNetworkPlaces, CLSIDPrintersAndFaxes and the one declared as
        ''' 871c5380-... So a match on the trailing group alone cannot tell them apart, and the
        ''' whole string has to be compared.
        ''' </summary>
        Public Const CLSIDBriefcase As String = "85bbd920-42a0-1069-a2e4-08002b30309d"
        Public Const CLSIDControlPanel As String = "5399e694-6ce5-4d6c-8fce-1d8870fdcba0"
        Public Const CLSIDControlPanelAllTasks As String = "ed7ba470-8e54-465e-825c-99712043e01c"
        Public Const CLSIDControlPanelCategoryView As String = "26ee0668-a00a-44d7-9371-beb064c98683"
        Public Const CLSIDControlPanelIconsView As String = "21ec2020-3aea-1069-a2dd-08002b30309d"
        Public Const CLSIDDialUpNetworking As String = "992cffa0-f557-101a-88ec-00dd010ccc48"
        Public Const CLSIDGamesExplorer As String = "ed228fdf-9ea8-4870-83b1-96b02cfe0d52"
        ''' <summary>
        ''' CLSIDSearch, CLSIDHelpAndSupport and CLSIDRun start with 2559a1f0, 2559a1f1 and 2559a1f3
        ''' and are identical after that, so any prefix or truncated comparison would treat the
        ''' three as one.
        ''' </summary>
        Public Const CLSIDHelpAndSupport As String = "2559a1f1-21d7-11d4-bdaf-00c04f60b9f0"
        Public Const CLSIDInternetExplorer As String = "871c5380-42a0-1069-a2ea-08002b30309d"
        Public Const CLSIDLibraries As String = "031e4825-7b94-4dc3-b131-e946b44c8dd5"
        Public Const CLSIDMicrosoftNetwork As String = "00028b00-0000-0000-c000-000000000046"
        Public Const CLSIDMicrosoftOfficeProfessional2003 As String = "90110409-6000-11d3-8cfe-0150048383c9"
        Public Const CLSIDMyComputer As String = "20d04fe0-3aea-1069-a2d8-08002b30309d"
        Public Const CLSIDMyDocuments As String = "450d8fba-ad25-11d0-98a8-0800361b1103"
        Public Const CLSIDMyNetworkPlaces As String = "208d2c60-3aea-1069-a2d7-08002b30309d"
        Public Const CLSIDNetworkComputersAndDevices As String = "f02c1a0d-be21-4350-88b0-7367fc96ef3c"
        Public Const CLSIDNetworkConnections As String = "7007acc7-3202-11d1-aad2-00805fc1270e"
        Public Const CLSIDPrintersAndFaxes As String = "2227a280-3aea-1069-a2de-08002b30309d"
        Public Const CLSIDProgramsFolder As String = "7be9d83c-a729-4d97-b5a7-1b7313c39e0a"
        Public Const CLSIDPublicFolder As String = "4336a54d-038b-4685-ab02-99bb52d3fb8b"
        Public Const CLSIDRecentPlaces As String = "22877a6d-37a1-461a-91b0-dbda5aaebc99"
        ''' <summary>
        ''' CLSIDRecycleBin (645ff040-...) and RecycleBinFolder (b7534046-...) have similar names
        ''' but different values. The same holds for CLSIDControlPanel and ControlPanelFolder,
        ''' CLSIDMyComputer and ComputerFolder, and CLSIDLibraries and Libraries, so a lookup must
        ''' use the group that matches the kind of identifier being checked.
        ''' </summary>
        Public Const CLSIDRecycleBin As String = "645ff040-5081-101b-9f08-00aa002f954e"
        Public Const CLSIDRemoteAppAndDesktopConnections As String = "241d7c96-f8bf-4f85-b01f-e2b043341a4b"
        Public Const CLSIDRun As String = "2559a1f3-21d7-11d4-bdaf-00c04f60b9f0"
        Public Const CLSIDScannersandCameras As String = "e211b736-43fd-11d1-9efb-0000f8757fcd"
        Public Const CLSIDScheduledTasks As String = "d6277990-4c6a-11cf-8d87-00aa0060f5bf"
        Public Const CLSIDSearch As String = "2559a1f0-21d7-11d4-bdaf-00c04f60b9f0"
        ''' <summary>
        ''' CLSIDShowDesktop and CLSIDWindowsSwitcher differ only at the end of the first group,
        ''' f90d versus f90e, and are otherwise equal.
        ''' </summary>
        Public Const CLSIDShowDesktop As String = "3080f90d-d7ad-11d9-bd98-0000947b0257"
        Public Const CLSIDStartMenu As String = "48e7caab-b918-4e58-a94d-505519c795dc"
        Public Const CLSIDTemporaryInternetFiles As String = "7bd29e00-76c1-11cf-9dd0-00a0c9034933"
        Public Const CLSIDTheInternet As String = "fbf23b42-e3f0-101b-8488-00aa003e56f8"
        Public Const CLSIDUrlHistoryFolder As String = "ff393560-c2a7-11cf-bff4-444553540000"
        ''' <summary>
        ''' CLSIDUsersFiles (59031a47-...) and UsersFiles (f3ce0f7c-...) differ in name only by the
        ''' prefix but hold unrelated values, so adding or dropping the prefix in a reference
        ''' silently switches which identifier is used.
        ''' </summary>
        Public Const CLSIDUsersFiles As String = "59031a47-3f72-44a7-89c5-5595fe6b30ee"
        Public Const CLSIDWebFolders As String = "bdeadf00-c265-11d0-bced-00a0c90ab50f"
        Public Const CLSIDWindowsSwitcher As String = "3080f90e-d7ad-11d9-bd98-0000947b0257"
#End Region
#Region "KnownFolderIDs"
        ''' <summary>
        ''' Nothing but the CLSID prefix separates the two groups for a caller; none of the names in
        ''' this region starts with it.
        ''' </summary>
        Public Const AccountPictures As String = "008ca0b1-55b4-4c56-b8a8-4de4b299d3be"
        Public Const AddNewPrograms As String = "de61d971-5ebc-4f02-a3a9-6c82895e5c04"
        Public Const AdminTools As String = "724ef170-a42d-4fef-9f26-b60e846fba4f"
        Public Const ApplicationShortcuts As String = "a3918781-e5f2-4890-b3d9-a7e54332328c"
        Public Const AppsFolder As String = "1e87508d-89c2-42f0-8a7e-645a0f50ca58"
        Public Const AppUpdates As String = "a305ce99-f527-492b-8b1a-7e76fa98d6e4"
        Public Const CDBurning As String = "9e52ab10-f80d-49df-acb8-4330f5687855"
        Public Const ChangeRemovePrograms As String = "df7266ac-9274-4867-8d55-3bd661de872d"
        Public Const CommonAdminTools As String = "d0384e7d-bac3-4797-8f14-cba229b392b5"
        Public Const CommonOEMLinks As String = "c1bae2d0-10df-4334-bedd-7aa20b227a9d"
        Public Const CommonPrograms As String = "0139d44e-6afe-49f2-8690-3dafcae6ffb8"
        Public Const CommonStartMenu As String = "a4115719-d62e-491d-aa7c-e74b8be3b067"
        Public Const CommonStartup As String = "82a5ea35-d9cd-47c5-9629-e15d2f714e6e"
        Public Const CommonTemplates As String = "b94237e7-57ac-4347-9151-b08c6c32d1f7"
        Public Const ComputerFolder As String = "0ac0837c-bbf8-452a-850d-79d08e667ca7"
        Public Const ConflictFolder As String = "4bfefb45-347d-4006-a5be-ac0cb0567192"
        Public Const ConnectionsFolder As String = "6f0cd92b-2e97-45d1-88ff-b0d186b8dedd"
        Public Const Contacts As String = "56784854-c6cb-462b-8169-88e350acb882"
        Public Const ControlPanelFolder As String = "82a74aeb-aeb4-465c-a014-d097ee346d63"
        Public Const Cookies As String = "2b0f765d-c0e9-4171-908e-08a611b84ff6"
        Public Const Desktop As String = "b4bfcc3a-db2c-424c-b029-7fe99a87c641"
        Public Const DeviceMetadataStore As String = "5ce4a5e9-e4eb-479d-b89f-130c02886155"
        ''' <summary>
        ''' Documents, DocumentsLibrary and PublicDocuments are three separate values. The same
        ''' plain, Library and Public split recurs for Music, Pictures and Videos, and RecordedTV
        ''' has a Library twin, so a lookup keyed on one never finds the others.
        ''' </summary>
        Public Const Documents As String = "fdd39ad0-238f-46af-adb4-6c85480369c7"
        Public Const DocumentsLibrary As String = "7b0db17d-9cd2-4a93-9733-46cc89022e7c"
        Public Const Downloads As String = "374de290-123f-4565-9164-39c4925e467b"
        Public Const Favorites As String = "1777f761-68ad-4d8a-87bd-30b759fa33dd"
        Public Const Fonts As String = "fd228cb7-ae11-4ae3-864c-16f3910ab8fe"
        Public Const Games As String = "cac52c1a-b53d-4edc-92d7-6b2e8ac19434"
        Public Const GameTasks As String = "054fae61-4dd8-4787-80b6-090220c4b700"
        Public Const History As String = "d9dc8a3b-b784-432e-a781-5a1130a75963"
        Public Const HomeGroup As String = "52528a6b-b9e3-4add-b60d-588c2dba842d"
        Public Const HomeGroupCurrentUser As String = "9b74b6a3-0dfd-4f11-9e78-5f7800f2e772"
        Public Const ImplicitAppShortcuts As String = "bcb5256f-79f6-4cee-b725-dc34e402fd46"
        Public Const InternetCache As String = "352481e8-33be-4251-ba85-6007caedcf9d"
        Public Const InternetFolder As String = "4d9f7874-4e0c-4904-967b-40b0d20c3e4b"
        Public Const Libraries As String = "1b3ea5dc-b587-4786-b4ef-bd1dc332aeae"
        Public Const Links As String = "bfb9d5e0-c6a9-404c-b2b2-ae6db6af4968"
        Public Const LocalAppData As String = "f1b32785-6fba-4fcf-9d55-7b8e7f157091"
        Public Const LocalAppDataLow As String = "a520a1a4-1780-4ff6-bd18-167343c5af16"
        Public Const LocalizedResourcesDir As String = "2a00375e-224c-49de-b8d1-440df7ef3ddc"
        Public Const Music As String = "4bd8d571-6d19-48d3-be97-422220080e43"
        Public Const MusicLibrary As String = "2112ab0a-c86a-4ffe-a368-0de96e47012e"
        Public Const NetHood As String = "c5abbf53-e17f-4121-8900-86626fc2c973"
        Public Const NetworkFolder As String = "d20beec4-5ca8-4905-ae3b-bf251ea09b53"
        Public Const OriginalImages As String = "2c36c0aa-5812-4b87-bfd0-4cd0dfb19b39"
        Public Const PhotoAlbums As String = "69d2cf90-fc33-4fb7-9a0c-ebb0f0fcb43c"
        Public Const Pictures As String = "33e28130-4e1e-4676-835a-98395c3bc3bb"
        Public Const PicturesLibrary As String = "a990ae9f-a03b-4e80-94bc-9912d7504104"
        Public Const Playlists As String = "de92c1c7-837f-4f69-a3bb-86e631204a23"
        Public Const PrintersFolder As String = "76fc4e2d-d6ad-4519-a663-37bd56068185"
        Public Const PrintHood As String = "9274bd8d-cfd1-41c3-b35e-b13f55a758f4"
        Public Const Profile As String = "5e6c858f-0e22-4760-9afe-ea3317b67173"
        Public Const ProgramData As String = "62ab5d82-fdc1-4dc3-a9dd-070d1d495d97"
        ''' <summary>
        ''' The three ProgramFiles constants and the three ProgramFilesCommon constants are six
        ''' distinct values, and nothing here maps one to another. A caller that accepts any of them
        ''' has to test each one it cares about.
        ''' </summary>
        Public Const ProgramFiles As String = "905e63b6-c1bf-494e-b29c-65b732d3d21a"
        Public Const ProgramFilesCommon As String = "f7f1ed05-9f6d-47a2-aaae-29d317c6f066"
        Public Const ProgramFilesCommonX64 As String = "6365d5a7-0f0d-45e5-87f6-0da56b6a4f7d"
        Public Const ProgramFilesCommonX86 As String = "de974d24-d9c6-4d3e-bf91-f4455120b917"
        Public Const ProgramFilesX64 As String = "6d809377-6af0-444b-8957-a3773f02200e"
        Public Const ProgramFilesX86 As String = "7c5a40ef-a0fb-4bfc-874a-c0f2e0b9fa8e"
        Public Const Programs As String = "a77f5d77-2e2b-44c3-a6a2-aba601054a51"
        ''' <summary>
        ''' The brackets are needed because Public is a reserved word. Callers can still write
        ''' ShellFolder.Public, since a keyword is allowed after a dot, and names such as
        ''' PublicDesktop need no brackets.
        ''' </summary>
        Public Const [Public] As String = "dfdf76a2-c82a-4d63-906a-5644ac457385"
        Public Const PublicDesktop As String = "c4aa340d-f20f-4863-afef-f87ef2e6ba25"
        Public Const PublicDocuments As String = "ed4824af-dce4-45a8-81e2-fc7965083634"
        Public Const PublicDownloads As String = "3d644c9b-1fb8-4f30-9b45-f670235f79c0"
        Public Const PublicGameTasks As String = "debf2536-e1a8-4c59-b6a2-414586476aea"
        Public Const PublicLibraries As String = "48daf80b-e6cf-4f4e-b800-0e69d84ee384"
        Public Const PublicMusic As String = "3214fab5-9757-4298-bb61-92a9deaa44ff"
        Public Const PublicPictures As String = "b6ebfb86-6907-413c-9af7-4fc2abf07cc5"
        Public Const PublicRingtones As String = "e555ab60-153b-4d17-9f04-a5fe99fc15ec"
        Public Const PublicUserTiles As String = "0482af6c-08f1-4c34-8c90-e17ec98b1e17"
        Public Const PublicVideos As String = "2400183a-6185-49fb-a2d8-4a392a602ba3"
        Public Const QuickLaunch As String = "52a4f021-7b75-48a9-9f6b-4b87a210bc8f"
        Public Const Recent As String = "ae50c081-ebd2-438a-8655-8a092e34987a"
        Public Const RecordedTV As String = "bd85e001-112e-431e-983b-7b15ac09fff1"
        Public Const RecordedTVLibrary As String = "1a6fdba2-f42d-4358-a798-b74d745926c5"
        Public Const RecycleBinFolder As String = "b7534046-3ecb-4c18-be4e-64cd4cb7d6ac"
        Public Const ResourceDir As String = "8ad10c31-2adb-4296-a8f7-e4701232c972"
        Public Const Ringtones As String = "c870044b-f49e-4126-a9c3-b52a1ff411e8"
        Public Const RoamedTileImages As String = "aaa8d5a5-f1d6-4259-baa8-78e7ef60835e"
        Public Const RoamingAppData As String = "3eb685db-65f9-4cf6-a03a-e3ef65729f3d"
        Public Const RoamingTiles As String = "00bcfc5a-ed94-4e48-96a1-3f6217f21990"
        Public Const SampleMusic As String = "b250c668-f57d-4ee1-a63c-290ee7d1aa1f"
        Public Const SamplePictures As String = "c4900540-2379-4c75-844b-64e6faf8716b"
        Public Const SamplePlaylists As String = "15ca69b3-30ee-49c1-ace1-6b5ec372afb5"
        Public Const SampleVideos As String = "859ead94-2e85-48ad-a71a-0969cb56a6cd"
        Public Const SavedGames As String = "4c5c32ff-bb9d-43b0-b5b4-2d72e54eaaa4"
        Public Const SavedSearches As String = "7d1d3a04-debb-4115-95cf-2f29da2920da"
        Public Const Screenshots As String = "b7bede81-df94-4682-a7d8-57a52620b86f"
        ''' <summary>
        ''' These two use capitals and underscores, unlike the rest of the class. VB identifiers are
        ''' case-insensitive, so Search_Csc binds here as well; only the underscore must match.
        ''' </summary>
        Public Const SEARCH_CSC As String = "ee32e446-31ca-4aba-814f-a5ebd2fd6d5e"
        Public Const SEARCH_MAPI As String = "98ec0e18-2098-4d44-8644-66979315a281"
        Public Const SearchHome As String = "190337d1-b8ca-4121-a639-6d472d16972a"
        Public Const SendTo As String = "8983036c-27c0-404b-8f08-102d10dcfd74"
        Public Const SidebarDefaultParts As String = "7b396e54-9ec5-4300-be0a-2482ebae1a26"
        Public Const SidebarParts As String = "a75d362e-50fc-4fb7-ac2c-a8beaa314493"
        ''' <summary>
        ''' StartMenu (625b53c3-...), CommonStartMenu (a4115719-...) and CLSIDStartMenu
        ''' (48e7caab-...) hold three different values.
        ''' </summary>
        Public Const StartMenu As String = "625b53c3-ab48-4ec1-ba1f-a1ef4146fc19"
        Public Const Startup As String = "b97d20bb-f46a-4c97-ba10-5e3608430854"
        Public Const SyncManagerFolder As String = "43668bf8-c14e-49b2-97c9-747784d784b7"
        Public Const SyncResultsFolder As String = "289a9a43-be44-4057-a41b-587a76d7e7f9"
        Public Const SyncSetupFolder As String = "0f214138-b1d3-4a90-bba9-27cbc0c5389a"
        ''' <summary>
        ''' Inside ShellFolder, an unqualified System resolves to this String constant before the
        ''' framework namespace. Code added to this class must therefore write Global.System to
        ''' reach the namespace.
        ''' </summary>
        Public Const System As String = "1ac14e77-02e7-4e5d-b744-2eb1ae5198b7"
        Public Const SystemX86 As String = "d65231b0-b2f1-4857-a4ce-a8e7c6ea7d27"
        Public Const Templates As String = "a63293e8-664e-48db-a079-df759e0509f7"
        Public Const UserPinned As String = "9e3995ab-1f9c-4f13-b827-48b24b6c7174"
        Public Const UserProfiles As String = "0762d272-c50a-4bb0-a382-697dcd729b80"
        Public Const UserProgramFiles As String = "5cd7aee2-2219-4a67-b85d-6c9ce15660cb"
        Public Const UserProgramFilesCommon As String = "bcbd3057-ca5c-4622-b42d-bc56db0ae516"
        Public Const UsersFiles As String = "f3ce0f7c-4901-4acc-8648-d5d44b04ef8f"
        Public Const UsersLibraries As String = "a302545d-deff-464b-abe8-61c8648d939b"
        Public Const Videos As String = "18989b1d-99b5-455b-841c-ab7c74e4ddfc"
        Public Const VideosLibrary As String = "491e922f-5643-4af4-a7eb-4e7a138d8174"
        ''' <summary>
        ''' A new constant must not reuse an existing name, even with different case, because VB
        ''' compares names case-insensitively and the duplicate fails to compile. Nothing in the
        ''' class checks that a value is well-formed GUID text, so a typo only shows up when a
        ''' caller parses it or fails to get a match.
        ''' </summary>
        Public Const Windows As String = "f38bf404-1d43-42f2-9305-67de0b28fc23"
#End Region
    End Class
End Namespace
