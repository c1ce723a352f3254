' Fetches repair pages for one selected vehicle and turns them into CymeRioResult trees. Every
' page request goes through GetStandardData, which fills {carid} from the selected vehicle, sends
' the request through MakeRequest, parses the JSON into the nested private classes and swaps
' inline images for local copies; toCymeRioResults then builds the tree of groups, links,
' breadcrumbs and styled HTML. MakeRequest lets the user release concurrent sessions and retries
' once when the service refuses access. GetStandardData returns Nothing until a vehicle is chosen
' by SetVehicle, which needs a prior Login, or by GetFirstVehicle. The Async methods run the same
' calls on thread-pool threads and report only through events, while GetResetHtml and
' GetFluidCapacitiesHtml search cached per-vehicle lists for a single article.
Imports System.Threading

''' <summary>
''' Signs in to the repair-data service, tracks the selected vehicle and navigation history, and
''' turns the service's JSON responses into CymeRioResult trees and styled HTML.
''' </summary>
Public Class CymeRioHelper
    ''' <summary>
    ''' One request helper serves every call in the class; MakeRequest reads its ErrorMessage after
    ''' each request to decide whether to offer session release and retry.
    ''' </summary>
    Private _WebRequestHelper As New WebRequestHelper
    ''' <summary>
    ''' Set True only by a successful Login and False by Logout; GetSearchSuggestions and SetVehicle
    ''' do nothing while it is False, but the page-fetch methods do not check it.
    ''' </summary>
    Private _IsLoggedIn As Boolean = False
    ''' <summary>
    ''' URLs passed to GetData with TrackHistory True, oldest first; GoBack reads the second-to-last
    ''' entry and removes the last, and GetVehicleHomePage never adds to it.
    ''' </summary>
    Private _NavigationHistory As New List(Of String)

    ' this is the vehicle selected by the user
    Private _Vehicle As Vehicle
    ''' <summary>
    ''' Profile fetched right after login; DisplayAccessPoints needs its userName and its site's
    ''' access-points link, and does nothing while this is Nothing.
    ''' </summary>
    Private _CymeRioProfile As CymeRioProfile
    ''' <summary>
    ''' When set, selection dialogs raised during calls that may run on worker threads are shown on
    ''' this form's thread through Invoke; when Nothing they are shown on the calling thread.
    ''' </summary>
    Private _CallingForm As Form

    ''' <summary>
    ''' Passed to the unified product log on each successful Login; stays EvdaTo unless the caller
    ''' changes CallingModule.
    ''' </summary>
    Private _CallingModule As UnifiedProductLog.UnifiedProducts = UnifiedProductLog.UnifiedProducts.EvdaTo
    Public Property CallingModule() As UnifiedProductLog.UnifiedProducts
        Get
            Return _CallingModule
        End Get
        Set(ByVal value As UnifiedProductLog.UnifiedProducts)
            _CallingModule = value
        End Set
    End Property

    ''' <summary>
    ''' Shape of the login response; Login reads only authenticationResult.
    ''' </summary>
    Private Class LoginResult
        Public Property authenticationResult As Boolean
        Public Property temporaryPassword As Boolean
        Public Property locked As Boolean
    End Class

    ''' <summary>
    ''' Base that service-relative paths are rewritten onto, from "about:/ADAG" in GetStandardData
    ''' and from "/ADAG" in GetURLFromNote.
    ''' </summary>
    Private Const BaseURL As String = "https://my.cymerio.com/ADAG"
    Private Const LoginURL As String = "https://my.cymerio.com/ADAG/sso/login"
    Private Const LogoutURL As String = "https://my.cymerio.com/ADAG/sso/logout"
    Private Const ProfileURL As String = "https://my.cymerio.com/ADAG/sso/profile"

    Private Const ReleaseAccessPointURL As String = "https://my.cymerio.com/ADAG/sso/authenticatedUser/product/access/relinquish"
    ''' <summary>
    ''' VINDecode appends the VIN directly after the trailing slash, followed by a query string.
    ''' </summary>
    Private Const VINDecodeURL As String = "https://my.cymerio.com/ADAG/car-lookup/v3/vins/"
    ''' <summary>
    ''' Like the other {carid} templates, this is filled with the selected vehicle's carid by
    ''' GetStandardData at request time; GetSpecifications reads the first group of its result.
    ''' </summary>
    Private Const SpecificationsURL As String = "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/search/*/show_itypes/9"
    Private Const ServiceReminderIndicatorURL As String = "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/components/3396"
    Private Const VehicleHomePageUrl As String = "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/components/1"
    ''' <summary>
    ''' GetResetHtml fills {carid} itself before passing this to GetStandardData, where the
    ''' placeholder replacement then has nothing left to change.
    ''' </summary>
    Private Const OilChangeReminderLampURL As String = "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/components/2593/itypes/10?locale=en_US&region=Region_1"
    ''' <summary>
    ''' "{search}" is replaced with the URL-encoded search text by DoCymeRioSearch; "{carid}" is
    ''' filled later by GetStandardData.
    ''' </summary>
    Private Const SearchURL As String = "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/federated_search/?page_size=100&search_terms={search}&spellcheck=true&grouped=true"
    Private Const Referrer As String = "https://my.cymerio.com/repair/"
    Private Const Accept As String = "application/json, text/plain, */*"

    ''' <summary>
    ''' Deserialized from the suggestion endpoint and handed unchanged to
    ''' GetSearchSuggestionsComplete, or Nothing when the request fails, cannot be parsed, or the
    ''' helper is not logged in.
    ''' </summary>
    Public Class SearchSuggestions
        Public Property inputTerms As String
        Public Property suggestions As String()
    End Class
    ''' <summary>
    ''' {0} is a String.Format slot filled with the URL-encoded search text in GetSearchSuggestions;
    ''' this URL never passes through GetStandardData, so no {carid} substitution applies.
    ''' </summary>
    Private Const SearchSuggestionsUrl As String = "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/40340/suggest/{0}/"

#Region "Events"

    ''' <summary>
    ''' Raised by GetStandardData just before its request, and only when a vehicle is selected.
    ''' </summary>
    Public Event GetDataStarted()
    ''' <summary>
    ''' Raised by GetData and GetVehicleHomePage on whatever thread ran them, including thread-pool
    ''' threads for the Async methods; on failure the argument is an empty CymeRioResult rather than
    ''' Nothing.
    ''' </summary>
    Public Event GetDataComplete(ByVal Result As CymeRioResult)

    ''' <summary>
    ''' Raised on the thread that ran GetSearchSuggestions, with Nothing when no suggestions were
    ''' obtained.
    ''' </summary>
    Public Event GetSearchSuggestionsComplete(ByVal Result As SearchSuggestions)

#End Region

    ''' <summary>
    ''' Profile response; Login stores it, and DisplayAccessPoints uses userName and the site's
    ''' access-points link found under _embedded.
    ''' </summary>
    Private Class CymeRioProfile
        ' Properties
        Public Property userId As Integer
        Public Property userName As String
        Public Property platformName As Object
        Public Property brandRefName As Object
        Public Property _links As Links
        Public Property _embedded As Embedded
    End Class

    Private Class Profile
        ' Properties
        Public Property personProfileId As Integer
        Public Property firstName As String
        Public Property lastName As String
        Public Property middleInitial As Object
        Public Property jobTitle As Object
        Public Property emailAddress As String
        Public Property phoneNumber As Object
        Public Property phoneNumberType As Object
        Public Property alternativePhoneNumber As Object
        Public Property alternativePhoneNumberType As Object
        Public Property recieveSms As Boolean
        Public Property _links As Links
    End Class

    Private Class Site
        ' Properties
        Public Property siteId As Integer
        Public Property siteName As String
        Public Property addressLine1 As String
        Public Property addressLine2 As Object
        Public Property emailAddress As String
        Public Property phoneNumber As String
        Public Property alternativePhoneNumber As Object
        Public Property phoneNumberTypeRef As String
        Public Property alternativePhoneNumberTypeRef As String
        Public Property contactName As String
        Public Property statusCd As String
        Public Property zipCode As String
        Public Property state As String
        Public Property stateCd As String
        Public Property city As String
        Public Property _links As Links
        Public Property href As String
    End Class

    ''' <summary>
    ''' VIN decode response; VINDecode returns only its results array.
    ''' </summary>
    Public Class VINDecodeResult
        Public Property vin As String
        Public Property count As Integer
        Public Property results As Vehicle()
    End Class

    ''' <summary>
    ''' A decoded vehicle; carid is the value substituted for {carid} in every page URL, and
    ''' description is the label SetVehicle shows when a VIN has several matches.
    ''' </summary>
    Public Class Vehicle
        Public Property carid As String
        Public Property year As String
        Public Property make As String
        Public Property model As String
        Public Property engine As String
        Public Property acesVehicleNames As String()
        Public Property acesEngineConfigNames As [String]()
        Public Property description As String
    End Class

    Private Class Self
        Public Property [href] As String
    End Class

    ''' <summary>
    ''' Mirrors a response's _links object: self.href is the link stored on every node, and
    ''' accessPoints is read only from the profile's site.
    ''' </summary>
    Private Class Links
        ' Properties
        Public Property self As Self
        Public Property accessPoints As AccessPoints
    End Class

    ''' <summary>
    ''' One concurrent session; token is sent back as accessTokenId to release it, and idleTime is
    ''' divided by 60 for the label in DisplayAccessPoints.
    ''' </summary>
    Private Class AccessPoint
        ' Properties
        Public Property userName As String
        Public Property userLogin As String
        Public Property productRole As String
        Public Property productName As String
        Public Property idleTime As Integer
        Public Property token As String
        Public Property moduleMaxUsers As Integer
        Public Property moduleConsumedUsers As Integer
        Public Property _links As Links
    End Class

    Private Class AccessPoints
        Public Property href As String
    End Class

    Private Class Car
        ' Properties
        Public Property year As String
        Public Property make As String
        Public Property model As String
        Public Property engine As String
        Public Property acesVehicleNames As Object()
        Public Property acesEngineConfigNames As Object()
        Public Property description As String
        Public Property _links As Links
        Public Property id As String
        Public Property url As String
        Public Property vins As Object()
        Public Property acesVehicleIds As Object()
        Public Property acesEngineConfigIds As Object()
        Public Property acesVehicleToEngineConfigIds As Object()
        Public Property acesVehicleToEngineConfigNames As Object()
        Public Property makeId As String
        Public Property modelId As String
        Public Property engineId As String
        Public Property isDiy As Boolean
        Public Property mapped As Boolean
        Public Property audiences As Object()
        Public Property newcarid As Object()
        Public Property aaiaLegacyIds As Object()
    End Class

    Private Class ItypeCategory
        ' Properties
        Public Property id As Integer
        Public Property name As String
    End Class

    ''' <summary>
    ''' A result or a group of results; results nests the same type, which the GEN3NA branch of
    ''' toCymeRioResults uses for group headings (groupCategory, total) over child rows (display,
    ''' self link).
    ''' </summary>
    Private Class Result
        ' Properties
        Public Property itypeCategory As ItypeCategory
        Public Property _links As Links
        Public Property groupCategory As GroupCategory
        Public Property total As Integer
        Public Property results As Result()
        Public Property relevance As Double
        Public Property display As String
        Public Property added_at As Date
        Public Property id As Integer
        Public Property repairs As Integer
        Public Property verifies As Integer
        Public Property body As String
    End Class

    ''' <summary>
    ''' Payload under _embedded.data; toCymeRioResults turns each populated array into one top-level
    ''' group, while content or article supplies the page HTML.
    ''' </summary>
    Private Class Data
        Public Property total As Integer
        Public Property results As Result()
        Public Property fluidsAndCapacities As FluidsAndCapacities
        Public Property article As Article
        Public Property components As Component()
        Public Property informationTypes As InformationType()
        Public Property nonStandards As NonStandard()
        Public Property tsbs As Tsb()
        Public Property content As [String]
        Public Property groupCategory As GroupCategory
        Public Property pagination As Pagination()
        Public Property dataSource As DataSource
        Public Property data As Data()
        Public Property COMMUNITY As COMMUNITY
        Public Property GEN3NA As GEN3NA
        Public Property partsAndLabor As PartsAndLabor
    End Class

    ''' <summary>
    ''' Common shape of listed items, so CheckKeywords can match the title and follow the self link
    ''' of information types and non-standard items alike.
    ''' </summary>
    Private Interface ICymeRioDataType
        Property title As String
        Property _links As Links
    End Interface

    Private Class Ancestor
        Implements ICymeRioDataType
        ' Properties
        Public Property title As String Implements ICymeRioDataType.title
        Public Property _links As Links Implements ICymeRioDataType._links
        Public Property type As String
        Public Property isPassthrough As Boolean
        Public Property id As String
    End Class

    ''' <summary>
    ''' Shared container for _embedded objects at several levels: the page payload, breadcrumb
    ''' ancestors, nested components, and the profile and its site.
    ''' </summary>
    Private Class Embedded
        Public Property data As Data
        Public Property informationTypes As InformationType()
        Public Property ancestors As Ancestor()
        Public Property car As Car
        Public Property components As Component()
        Public Property profile As Profile
        Public Property site As Site
        Public Property probableCauseDataTotal As Integer
        Public Property total As Integer
        Public Property communityDataTotal As Integer
    End Class

    Private Class FluidType
        ' Properties
        Public Property title As String
        Public Property orderingPath As String
        Public Property content As String
    End Class

    Private Class Component
        Implements ICymeRioDataType

        ' Properties
        Public Property title As String Implements ICymeRioDataType.title
        Public Property _links As Links Implements ICymeRioDataType._links
        Public Property dataTypes As String()
        Public Property hasComponents As Boolean
        Public Property id As String
        Public Property _embedded As Embedded
    End Class

    Private Class Capacity
        ' Properties
        Public Property title As String
        Public Property orderingPath As String
        Public Property content As String
    End Class

    Private Class InformationType
        Implements ICymeRioDataType
        ' Properties
        Public Property title As String Implements ICymeRioDataType.title
        Public Property _links As Links Implements ICymeRioDataType._links
        Public Property id As String
    End Class

    Private Class NonStandard
        Implements ICymeRioDataType
        ' Properties
        Public Property title As String Implements ICymeRioDataType.title
        Public Property _links As Links Implements ICymeRioDataType._links
        Public Property id As String
    End Class

    Private Class Tsb
        Implements ICymeRioDataType
        ' Properties
        Public Property title As String Implements ICymeRioDataType.title
        Public Property _links As Links Implements ICymeRioDataType._links
        Public Property number As String
        ''' <summary>
        ''' Maps the JSON key "date" onto tsbDate, which toCymeRioResults shows as the second
        ''' sub-name of each TSB row.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("date")>
        Public Property tsbDate As String
    End Class

    Private Class FluidsAndCapacities
        ' Properties
        Public Property articleTitle As String
        Public Property fluidTypes As FluidType()
        Public Property capacities As Capacity()
        Public Property fluidsAndCapacities As Object()
    End Class

    Private Class Article
        Implements ICymeRioDataType
        ' Properties
        Public Property title As String Implements ICymeRioDataType.title
        Public Property _links As Links Implements ICymeRioDataType._links
        Public Property id As String
        Private Property _content As String
        Public Property content As String
            Get
                Return _content
            End Get
            Set(value As String)
                _content = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Response shape of the engine-oil page read by GetFluidCapacitiesHtml, which uses only
    ''' _embedded.data.article.content.
    ''' </summary>
    Private Class FluidCapacitiesArticle
        Implements ICymeRioDataType
        ' Properties
        Public Property title As String Implements ICymeRioDataType.title
        Public Property _links As Links Implements ICymeRioDataType._links
        Public Property type As String
        Public Property car As Car
        Public Property id As String
        Public Property _embedded As Embedded
    End Class

    Private Class DataSource
        ' Properties
        Public Property name As String
        Public Property display As String
        Public Property id As String
    End Class

    Private Class GroupCategory
        ' Properties
        Public Property name As String
        Public Property id As String
        Public Property relevance As Double
    End Class

    Private Class Pagination
        ' Properties
        Public Property page As Integer
        Public Property pageSize As Integer
        Public Property pageCount As Integer
        Public Property totalCount As Integer
        Public Property _links As Links()
    End Class

    Private Class COMMUNITY
        Public Property version As String
        Public Property type As String
        Public Property id As Object
        Public Property app As String
        Public Property _links As Links
    End Class

    ''' <summary>
    ''' Grouped results section; toCymeRioResults reads _embedded.data.results, whose entries are
    ''' groups holding their own results.
    ''' </summary>
    Private Class GEN3NA
        Public Property app As String
        Public Property version As String
        Public Property type As String
        Public Property _links As Links
        Public Property _embedded As Embedded
    End Class


    ''' <summary>
    ''' Parts and labor payload; parts and labor qualifiers nest recursively and are turned into
    ''' trees by AddPart and AddLabor.
    ''' </summary>
    Public Class PartsAndLabor
        Public Property parts As Parts
        Public Property labors As Labors
    End Class

    Public Class Labors
        Public Property operations As Operation()
    End Class

    Public Class Operation
        Public Property qualifiers As Qualifier()
        Public Property operation As String
        Public Property note As String
    End Class

    ''' <summary>
    ''' Recursive node: each qualifier may carry labor times, a list of parts, and further
    ''' qualifiers one level deeper, which AddPart and AddLabor follow with no depth limit.
    ''' </summary>
    Public Class Qualifier
        Public Property name As String
        Public Property labor As Labor
        Public Property part As Part()
        Public Property qualifiers As Qualifier()
    End Class

    Public Class Parts
        Public Property qualifiers As Qualifier()
    End Class

    Public Class Labor
        Public Property skill As String
        Public Property note As String
        Public Property standardtime As String
        Public Property warrantytime As String
    End Class

    Public Class Part
        Public Property partnumber As String
        Public Property price As String
        Public Property pricecode As String
        Public Property name As String
        Public Property note As String
    End Class

    ''' <summary>
    ''' Deserialized form of any page response; GetStandardData produces it and sets url, and
    ''' toCymeRioResults or CheckSearchResultForKeyWords consume it.
    ''' </summary>
    Private Class SearchResult
        Implements ICymeRioDataType

        ' Properties
        Public Property url As String = String.Empty
        Public Property title As String Implements ICymeRioDataType.title
        Public Property _links As Links Implements ICymeRioDataType._links
        Public Property type As String
        Public Property pageType As String
        Public Property car As Car
        Public Property id As String
        Public Property searchTerm As String
        Public Property _embedded As Embedded

        ''' <summary>
        ''' Builds one root CymeRioResult: each non-empty section of _embedded.data becomes a named
        ''' child group in a fixed order (Components, Information, NonStandard, Parts and Labor,
        ''' TSB, Results, then one group per GEN3NA entry), page HTML goes to Content, and ancestors
        ''' become the breadcrumb trail. A response without _embedded yields an empty root with no
        ''' breadcrumbs.
        ''' </summary>
        Public Function toCymeRioResults() As CymeRioResult
            Dim ret As New CymeRioResult

            If _embedded IsNot Nothing Then

                If _embedded.data IsNot Nothing Then
                    If _embedded.data.components IsNot Nothing Then
                        If _embedded.data.components.Count > 0 Then
                            Dim components As New CymeRioResult
                            components.Name = "Components"
                            For Each itm In _embedded.data.components
                                Dim component As New CymeRioResult
                                component.Name = itm.title
                                ' Component groups go two levels deep: each component's own
                                ' _embedded.components become its children, and deeper nesting is
                                ' not read.
                                If itm._links IsNot Nothing AndAlso itm._links.self IsNot Nothing AndAlso itm._links.self.href IsNot Nothing Then component.URL = itm._links.self.href

                                If itm._embedded IsNot Nothing Then
                                    If itm._embedded.components IsNot Nothing Then
                                        For Each itm2 In itm._embedded.components
                                            ' process children
                                            Dim component2 As New CymeRioResult
                                            component2.Name = itm2.title
                                            If itm2._links IsNot Nothing AndAlso itm2._links.self IsNot Nothing AndAlso itm2._links.self.href IsNot Nothing Then
                                                component2.URL = itm2._links.self.href
                                            End If
                                            component.ChildCymeRioResultList.Add(component2)
                                        Next
                                    End If
                                End If

                                components.ChildCymeRioResultList.Add(component)
                            Next
                            ret.ChildCymeRioResultList.Add(components)
                        End If
                    End If

                    If _embedded.data.informationTypes IsNot Nothing Then
                        If _embedded.data.informationTypes.Count > 0 Then
                            Dim information As New CymeRioResult
                            information.Name = "Information"
                            For Each itm In _embedded.data.informationTypes
                                Dim informationType As New CymeRioResult
                                informationType.Name = itm.title
                                If itm._links IsNot Nothing AndAlso itm._links.self IsNot Nothing AndAlso itm._links.self.href IsNot Nothing Then
                                    informationType.URL = itm._links.self.href
                                End If
                                information.ChildCymeRioResultList.Add(informationType)
                            Next
                            ret.ChildCymeRioResultList.Add(information)
                        End If
                    End If

                    If _embedded.data.nonStandards IsNot Nothing Then
                        If _embedded.data.nonStandards.Count > 0 Then
                            Dim nonStandards As New CymeRioResult
                            nonStandards.Name = "NonStandard"
                            For Each itm In _embedded.data.nonStandards
                                Dim nonStandard As New CymeRioResult
                                nonStandard.Name = itm.title
                                If itm._links IsNot Nothing AndAlso itm._links.self IsNot Nothing AndAlso itm._links.self.href IsNot Nothing Then
                                    nonStandard.URL = itm._links.self.href
                                End If
                                nonStandards.ChildCymeRioResultList.Add(nonStandard)
                            Next
                            ret.ChildCymeRioResultList.Add(nonStandards)
                        End If
                    End If

                    ' This group is added whenever partsAndLabor is present, even when neither
                    ' parts nor labors is, so it can end up empty.
                    If _embedded.data.partsAndLabor IsNot Nothing Then
                        Dim partsAndLabor As New CymeRioResult
                        partsAndLabor.Name = "Parts and Labor"

                        If _embedded.data.partsAndLabor.parts IsNot Nothing Then
                            If _embedded.data.partsAndLabor.parts.qualifiers IsNot Nothing Then
                                Dim parts As New CymeRioResult
                                parts.Name = "Parts"
                                parts.SubNames.Add("")
                                parts.SubNames.Add("")
                                parts.SubNames.Add("")
                                For Each itm In _embedded.data.partsAndLabor.parts.qualifiers
                                    AddPart(parts, itm)
                                Next
                                partsAndLabor.ChildCymeRioResultList.Add(parts)
                            End If
                        End If

                        If _embedded.data.partsAndLabor.labors IsNot Nothing Then
                            If _embedded.data.partsAndLabor.labors.operations IsNot Nothing Then
                                Dim labors As New CymeRioResult
                                labors.Name = "Labor"
                                ' Three empty sub-names give the Labor header as many sub-name
                                ' entries as AddLabor puts on each qualifier row (skill, warranty,
                                ' standard).
                                labors.SubNames.Add("")
                                labors.SubNames.Add("")
                                labors.SubNames.Add("")
                                For Each itm In _embedded.data.partsAndLabor.labors.operations
                                    Dim Labor As New CymeRioResult
                                    ' Each operation becomes a row whose note, when non-empty, is
                                    ' added as a child before the qualifier rows.
                                    Labor.Name = itm.operation
                                    AddNote(Labor, itm.note)
                                    If itm.qualifiers IsNot Nothing Then
                                        For Each itm2 In itm.qualifiers
                                            ' make an all data result for each then add any 2nd level qualifiers
                                            AddLabor(Labor, itm2)
                                        Next
                                    End If
                                    labors.ChildCymeRioResultList.Add(Labor)
                                Next
                                partsAndLabor.ChildCymeRioResultList.Add(labors)
                            End If
                        End If

                        ret.ChildCymeRioResultList.Add(partsAndLabor)
                    End If

                    If _embedded.data.tsbs IsNot Nothing Then
                        If _embedded.data.tsbs.Count > 0 Then
                            Dim tsbs As New CymeRioResult
                            tsbs.Name = "TSB"
                            For Each itm In _embedded.data.tsbs
                                Dim tsb As New CymeRioResult
                                tsb.Name = itm.title
                                ' Sub-names hold the bulletin number and then its date, in that
                                ' order.
                                tsb.SubNames.Add(itm.number)
                                tsb.SubNames.Add(itm.tsbDate)

                                tsb.URL = itm._links.self.href

                                tsbs.ChildCymeRioResultList.Add(tsb)
                            Next
                            ret.ChildCymeRioResultList.Add(tsbs)
                        End If
                    End If

                    If _embedded.data.results IsNot Nothing Then
                        If _embedded.data.results.Count > 0 Then
                            Dim results As New CymeRioResult
                            results.Name = "Results"
                            For Each itm In _embedded.data.results
                                ' The first parenthesized segment is removed from the display
                                ' text, together with every other copy of the same text. For
                                ' example, "Filter (X1) >> Parts" becomes "Filter  >> Parts"; the
                                ' extra spaces are trimmed later by AddCymeRioResultNode.
                                If itm.display.Contains("(") Then
                                    Dim strURLCd As String = ParseHelper.GetStringBetween(itm.display, "(", ")")
                                    itm.display = itm.display.Replace("(" + strURLCd + ")", "")
                                End If
                                ' "&gt;" is decoded before splitting, so an encoded ">>" separator
                                ' also splits. For example, "Engine Oil >> Specifications" gives
                                ' {"Engine Oil", "Specifications"}.
                                Dim DisplayParts As String() = Split(itm.display.Replace("&gt;", ">"), " >> ")
                                ' Segment 1 becomes the top-level group and segment 0 sits beneath
                                ' it; nodes with the same trimmed name are reused, so results that
                                ' share a group merge, and a reused node keeps the URL it was
                                ' created with. For "Engine Oil >> Specifications" the link lands
                                ' on "Engine Oil" under "Specifications"; for "A >> B >> C", A
                                ' under B gets no link and C, added under A by the loop below,
                                ' gets it.
                                Dim parent = CymeRioResult.AddCymeRioResultNode(results.ChildCymeRioResultList, DisplayParts(1), Nothing)
                                Dim child = CymeRioResult.AddCymeRioResultNode(parent.ChildCymeRioResultList, DisplayParts(0), If(DisplayParts.Length <= 2, itm._links.self.href, Nothing))

                                For letter = 2 To DisplayParts.Length - 1
                                    child = CymeRioResult.AddCymeRioResultNode(child.ChildCymeRioResultList, DisplayParts(letter), If(letter = DisplayParts.Length - 1, itm._links.self.href, Nothing))
                                Next

                            Next
                            ret.ChildCymeRioResultList.Add(results)
                        End If
                    End If

                    If _embedded.data.GEN3NA IsNot Nothing Then
                        If _embedded.data.GEN3NA._embedded IsNot Nothing Then
                            If _embedded.data.GEN3NA._embedded.data IsNot Nothing Then
                                If _embedded.data.GEN3NA._embedded.data.results IsNot Nothing Then
                                    For Each itm In _embedded.data.GEN3NA._embedded.data.results
                                        Dim GEN3NA As New CymeRioResult
                                        ' The heading is the group name with its count, so group
                                        ' "Repairs" with total 12 becomes "Repairs (12)"; each
                                        ' such group is added directly to the root rather than
                                        ' under a shared parent.
                                        GEN3NA.Name = itm.groupCategory.name & " (" & itm.total.ToString.Trim & ")"
                                        For Each itm2 In itm.results
                                            Dim child As New CymeRioResult
                                            child.Name = itm2.display
                                            If itm2._links IsNot Nothing AndAlso itm2._links.self IsNot Nothing AndAlso itm2._links.self.href IsNot Nothing Then
                                                child.URL = itm2._links.self.href
                                            End If
                                            GEN3NA.ChildCymeRioResultList.Add(child)
                                        Next
                                        ret.ChildCymeRioResultList.Add(GEN3NA)
                                    Next
                                End If
                            End If
                        End If
                    End If

                End If

                ' data.content is styled first; an article, when present, then replaces it and
                ' also sets the root's Name.
                If _embedded.data IsNot Nothing AndAlso _embedded.data.content IsNot Nothing Then
                    ret.Content = StyleHtml(_embedded.data.content)
                End If

                If _embedded.data IsNot Nothing AndAlso _embedded.data.article IsNot Nothing Then
                    ret.Content = StyleHtml(_embedded.data.article.content)
                    ret.Name = _embedded.data.article.title
                End If

                ' Breadcrumbs are (URL, title) pairs: the ancestors in server order, then the
                ' current page last.
                If _embedded.ancestors IsNot Nothing AndAlso _embedded.ancestors.Count > 0 Then

                    For Each itm In _embedded.ancestors
                        ret.BreadCrumbList.Add(New KeyValuePair(Of String, String)(itm._links.self.href, itm.title))
                    Next
                    ' With a single group, that group is renamed to the last ancestor's title
                    ' instead of its section name such as "Information".
                    If ret.ChildCymeRioResultList.Count = 1 Then
                        ret.ChildCymeRioResultList(0).Name = _embedded.ancestors.Last.title
                    End If

                    ' The current page's crumb falls back to type when title is empty, and to the
                    ' request url when the self href is empty.
                    Dim crumbTitle As String = If(String.IsNullOrEmpty(Me.title), Me.type, Me.title)
                    Dim crumbUrl As String = If(String.IsNullOrEmpty(Me._links.self.href), Me.url, Me._links.self.href)
                    ret.BreadCrumbList.Add(New KeyValuePair(Of String, String)(crumbUrl, crumbTitle))
                Else
                    ' this should only happen to the home page
                    ret.BreadCrumbList.Add(New KeyValuePair(Of String, String)(VehicleHomePageUrl, "Vehicle"))
                End If

            End If

            Return ret
        End Function

    End Class

    ''' <summary>
    ''' Tree node handed to callers: Name and SubNames label a row, URL is the link to load through
    ''' GetData, Content holds styled page HTML on the root, and toCymeRioResults fills
    ''' BreadCrumbList only on the root.
    ''' </summary>
    Public Class CymeRioResult
        Public Name As String
        Public SubNames As New List(Of String)
        Public URL As String = String.Empty
        Public Content As String
        Public ChildCymeRioResultList As New List(Of CymeRioResult)
        Public BreadCrumbList As New List(Of KeyValuePair(Of String, String))

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Used for fixed links such as the Popular Information entries.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Url As String)
            Me.Name = Name
            Me.URL = Url
        End Sub

        ''' <summary>
        ''' Returns the child named Name (after trimming) from lst, creating it with URL when
        ''' missing. lst is ByRef because a Nothing list is replaced by a new one and, after each
        ''' insertion, the caller's variable or field is replaced by a new list sorted by Name, so
        ''' lists built only through this method stay ordered. An existing node keeps its original
        ''' URL.
        ''' </summary>
        Public Shared Function AddCymeRioResultNode(ByRef lst As List(Of CymeRioResult), ByVal Name As String, ByVal URL As String) As CymeRioResult
            Dim TrimName As String = Name
            If lst Is Nothing Then
                lst = New List(Of CymeRioResult)
            End If
            TrimName = TrimName.Trim
            Dim CymeRioResult As CymeRioResult
            Dim lstSearch = lst.Where(Function(CymeRioResultSearch) CymeRioResultSearch.Name = TrimName).ToList
            If lstSearch.Count = 0 Then
                CymeRioResult = New CymeRioResult
                CymeRioResult.Name = TrimName
                If URL IsNot Nothing Then
                    CymeRioResult.URL = URL
                End If
                lst.Add(CymeRioResult)
                lst = lst.OrderBy(Function(x) x.Name).ToList
            Else
                CymeRioResult = lstSearch(0)
            End If
            Return CymeRioResult
        End Function

        ''' <summary>
        ''' Returns the first node whose Name equals Name, or Nothing; unlike AddCymeRioResultNode
        ''' it does not trim the name.
        ''' </summary>
        Public Shared Function FindCymeRioNode(ByVal lst As List(Of CymeRioResult), ByVal Name As String) As CymeRioResult

            Dim CymeRioResult As CymeRioResult = Nothing
            Dim lstSearch = lst.Where(Function(CymeRioResultSearch) CymeRioResultSearch.Name = Name).ToList
            If lstSearch.Count > 0 Then
                CymeRioResult = lstSearch(0)
            End If
            Return CymeRioResult
        End Function

    End Class

    ''' <summary>
    ''' One search word for CheckKeywords; Exact requires the whole title to equal the word,
    ''' otherwise a substring match is enough, and Exclude marks words whose match rejects the item.
    ''' </summary>
    Private Class KeyWord

        Public Property Word As String
        Public Property Exact As Boolean = False
        Public Property Exclude As Boolean = False

        Public Sub New(ByVal Word As String)
            _New(Word, False, False)
        End Sub
        Public Sub New(ByVal Word As String, ByVal Exact As Boolean)
            _New(Word, Exact, False)
        End Sub
        Public Sub New(ByVal Word As String, ByVal Exact As Boolean, ByVal Exclude As Boolean)
            _New(Word, Exact, Exclude)
        End Sub

        ''' <summary>
        ''' The word is stored lower-cased because CheckKeywords compares it with the lower-cased
        ''' title, which makes every match case-insensitive.
        ''' </summary>
        Private Sub _New(ByVal Word As String, Optional ByVal Exact As Boolean = False, Optional ByVal Exclude As Boolean = False)
            Me.Word = Word.ToLower
            Me.Exact = Exact
            Me.Exclude = Exclude
        End Sub


    End Class
    ''' <summary>
    ''' Outcome of scanning one page: boolContinue with URL means follow that link next, ArticleHTML
    ''' holds an article found on the page, and boolFound records that some keyword matched.
    ''' </summary>
    Private Class KeyWordSearchResult
        Public boolContinue As Boolean = False
        Public boolFound As Boolean = False
        Public URL As String = ""
        Public ArticleHTML As String = ""
    End Class
    ''' <summary>
    ''' Order matters: CheckKeywords stops at the first matching word, so the scan-tool exclusions
    ''' listed first reject a title such as "Oil Life Monitor Reset w/ Scan Tool" before "reset" can
    ''' accept it, while "Oil Life Monitor Reset" is accepted through "reset".
    ''' </summary>
    Private OilChangeKeyWords As New List(Of KeyWord) From {
        New KeyWord("w/ Scan Tool", False, True),
        New KeyWord("with/ Scan Tool", False, True),
        New KeyWord("reset"),
        New KeyWord("procedures", True),
        New KeyWord("oil life monitor"),
        New KeyWord("oil life system")
    }
    ''' <summary>
    ''' Used for the maintenance-lamp walk; "procedures" and "service and repair" are exact, so they
    ''' match only titles equal to those words.
    ''' </summary>
    Private MaintenanceRequiredKeyWords As New List(Of KeyWord) From {
        New KeyWord("w/ Scan Tool", False, True),
        New KeyWord("with/ Scan Tool", False, True),
        New KeyWord("Inspection Service", False, True),
        New KeyWord("reset"),
        New KeyWord("procedures", True),
        New KeyWord("oil life monitor"),
        New KeyWord("oil life system"),
        New KeyWord("Service Interval"),
        New KeyWord("Service and Repair", True),
        New KeyWord("Service Reminder"),
        New KeyWord("Indicator Reset")
    }
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Supplying the form lets dialogs raised during background calls run on its thread.
    ''' </summary>
    Public Sub New(ByVal CallingForm As Form)
        _CallingForm = CallingForm
    End Sub

    ''' <summary>
    ''' Setting this directly skips SetVehicle, so the cached specifications and indicators are not
    ''' cleared.
    ''' </summary>
    Public Property CymeRioVehicle() As Vehicle
        Get
            Return _Vehicle
        End Get
        Set(value As Vehicle)
            _Vehicle = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one row for the qualifier under the parent, a child row per part (name, sub-names part
    ''' number then price, then notes for price code and note), and then recursive rows for nested
    ''' qualifiers, so the tree mirrors the qualifier nesting.
    ''' </summary>
    Private Shared Sub AddPart(ByRef ParentPartResult As CymeRioResult, ByVal Qualifier As Qualifier)
        Dim PartResult As New CymeRioResult
        PartResult.Name = Qualifier.name
        If Qualifier.part IsNot Nothing Then
            For Each itm In Qualifier.part
                Dim PartResult2 As New CymeRioResult
                PartResult2.Name = itm.name
                PartResult2.SubNames.Add(itm.partnumber)
                PartResult2.SubNames.Add(itm.price)
                AddNote(PartResult2, itm.pricecode)
                AddNote(PartResult2, itm.note)
                PartResult.ChildCymeRioResultList.Add(PartResult2)
            Next
        End If
        If Qualifier.qualifiers IsNot Nothing Then
            For Each itm In Qualifier.qualifiers
                ' make all data result for each then add any 2nd level qualifiers
                AddPart(PartResult, itm)
            Next
        End If
        ParentPartResult.ChildCymeRioResultList.Add(PartResult)
    End Sub

    ''' <summary>
    ''' Adds the note as a child row only when it is non-empty; its URL is whatever link
    ''' GetURLFromNote finds in the note, made absolute, or empty.
    ''' </summary>
    Private Shared Sub AddNote(ByRef ParentResult As CymeRioResult, ByVal Note As String)
        If Note IsNot Nothing Then
            If Note <> String.Empty Then
                Dim child As New CymeRioResult
                child.Name = Note
                child.URL = GetURLFromNote(Note)
                ParentResult.ChildCymeRioResultList.Add(child)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same recursion as AddPart but for labor: the row's sub-names are the prefixed skill,
    ''' warranty and standard times in that order, and qualifiers without labor data get no
    ''' sub-names.
    ''' </summary>
    Private Shared Sub AddLabor(ByRef ParentLaborResult As CymeRioResult, ByVal Qualifier As Qualifier)
        Dim LaborResult As New CymeRioResult
        LaborResult.Name = Qualifier.name
        If Qualifier.labor IsNot Nothing Then
            LaborResult.SubNames.Add("Skill: " & Qualifier.labor.skill)
            LaborResult.SubNames.Add("Warranty: " & Qualifier.labor.warrantytime)
            LaborResult.SubNames.Add("Standard: " & Qualifier.labor.standardtime)
            AddNote(LaborResult, Qualifier.labor.note)
        End If
        If Qualifier.qualifiers IsNot Nothing Then
            For Each itm In Qualifier.qualifiers
                ' make all data result for each then add any 2nd level qualifiers
                AddLabor(LaborResult, itm)
            Next
        End If
        ParentLaborResult.ChildCymeRioResultList.Add(LaborResult)
    End Sub

    ''' <summary>
    ''' True only when both the stored user name and password are non-empty; Login uses it to decide
    ''' whether to show the login dialog first.
    ''' </summary>
    Public Function IsConfigured() As Boolean
        If ShopManagement.Instance.Settings(SettingKey.CymeRioRepairUserName) <> String.Empty AndAlso ShopManagement.Instance.Settings(SettingKey.CymeRioRepairPassword) <> String.Empty Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The dialog is given the two setting keys that IsConfigured and Login read; the return value
    ''' is the dialog's IsSuccess.
    ''' </summary>
    Public Shared Function ShowLoginForm() As Boolean
        Dim loginDialog As New LoginDialog("CymeRio Repair", SettingKey.CymeRioRepairUserName, SettingKey.CymeRioRepairPassword, My.Resources.cymerio, False)
        loginDialog.ShowDialog()
        Return loginDialog.IsSuccess
    End Function

    ''' <summary>
    ''' Titles matched by FindCymeRioNode against specification and reminder-indicator nodes, so
    ''' they must equal the node names after AddCymeRioResultNode's trimming.
    ''' </summary>
    Private Const FLUIDSPECIFICATIONS As String = "Fluid Types and Capacities"
    Private Const FLUIDSENGINEOIL As String = "Engine Oil"
    Private Const SERVICEOILCHANGEREMINDERLAMP As String = "Oil Change Reminder Lamp"
    Private Const MAINTENANCEREQUIREDLAMPINDICATOR As String = "Maintenance Required Lamp/Indicator"

    ''' <summary>
    ''' Returns False when credentials are missing and the dialog is not completed, when the
    ''' response is empty or cannot be parsed, or when authenticationResult is false; on True the
    ''' profile is fetched and the login is logged to the unified product log.
    ''' </summary>
    Public Function Login() As Boolean
        Dim ret As Boolean = False
        If Not IsConfigured() Then
            If ShowLoginForm() = False Then
                Return False
            End If
        End If
        Dim JSon As New Newtonsoft.Json.Linq.JObject()
        ' devId is "web-" followed by a new GUID, so each login presents a fresh device id.
        JSon.Add(New Newtonsoft.Json.Linq.JProperty("devId", "web-" & Guid.NewGuid.ToString))
        JSon.Add(New Newtonsoft.Json.Linq.JProperty("username", ShopManagement.Instance.Settings(SettingKey.CymeRioRepairUserName)))
        JSon.Add(New Newtonsoft.Json.Linq.JProperty("password", ShopManagement.Instance.Settings(SettingKey.CymeRioRepairPassword)))

        Dim RequestParameters = New WebRequestHelper.RequestParameters With {
                .ContentType = WebRequestHelper.RequestContentType.Json,
                .Url = LoginURL,
                .Data = JSon.ToString,
                .Method = WebRequestHelper.RequestMethod.HttpPost,
                .AllowRedirect = True
            }

        Dim retdat = MakeRequest(RequestParameters)

        If retdat <> String.Empty Then
            Try
                Dim LoginResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LoginResult)(retdat)
                ' Comparing the Boolean's lower-cased text with "true" amounts to testing it for
                ' True.
                If LoginResult.authenticationResult.ToString().ToLower = "true" Then
                    ret = True
                    ' Success is recorded before the profile request, so a failed profile fetch
                    ' still leaves the helper logged in, with _CymeRioProfile possibly Nothing.
                    _IsLoggedIn = True

                    ' now get the user profile
                    RequestParameters = New WebRequestHelper.RequestParameters With {
                                            .ContentType = WebRequestHelper.RequestContentType.Json,
                                            .Url = ProfileURL,
                                            .Data = JSon.ToString,
                                            .Method = WebRequestHelper.RequestMethod.HttpGet,
                                            .AllowRedirect = True
                                        }

                    ' The profile GET reuses the login JSON as its request data and goes through
                    ' MakeRequest like any other call.
                    retdat = MakeRequest(RequestParameters)

                    _CymeRioProfile = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CymeRioProfile)(retdat)

                End If
            Catch ex As Exception

            End Try

        End If
        If ret Then
            UnifiedProductLog.CreateUnifiedProductLog(_CallingModule, UnifiedProductLog.UnifiedActions.CymeRioRepairLogin, False)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Marks the helper logged out whatever the logout request returns; the selected vehicle,
    ''' caches and history are left as they are.
    ''' </summary>
    Public Sub Logout()
        Dim RequestParameters = New WebRequestHelper.RequestParameters With {
                .ContentType = WebRequestHelper.RequestContentType.TextHtml,
                .Url = LogoutURL,
                .Method = WebRequestHelper.RequestMethod.HttpGet,
                .AllowRedirect = True,
                .KeepAlive = False,
                .AllowUnsafeHeaderParsing = True
            }

        MakeRequest(RequestParameters)

        _IsLoggedIn = False

    End Sub

    ''' <summary>
    ''' Most service calls pass through here; image downloads and the session listing and release
    ''' calls do not. When the helper's ErrorMessage mentions "(403)" or "Forbidden", the user is
    ''' offered the chance to close concurrent sessions and the same request is sent once more; the
    ''' retry's result is returned whether it succeeds or not.
    ''' </summary>
    Private Function MakeRequest(ByVal RequestParameters As WebRequestHelper.RequestParameters) As String
        Dim retdat = _WebRequestHelper.MakeRequest(RequestParameters)
        If _WebRequestHelper.ErrorMessage <> String.Empty Then
            If _WebRequestHelper.ErrorMessage.Contains("(403)") OrElse _WebRequestHelper.ErrorMessage.Contains("Forbidden") Then
                DisplayAccessPoints()
                retdat = _WebRequestHelper.MakeRequest(RequestParameters)
            End If
        End If
        Return retdat
    End Function

    ''' <summary>
    ''' Lists the account's open sessions from the profile's access-points link and releases the
    ''' ones the user selects. It calls the request helper directly rather than MakeRequest, so a
    ''' forbidden response here cannot start another round. Without a profile, site or link it does
    ''' nothing.
    ''' </summary>
    Private Sub DisplayAccessPoints()
        If _CymeRioProfile IsNot Nothing Then
            If _CymeRioProfile._embedded IsNot Nothing Then
                If _CymeRioProfile._embedded.site IsNot Nothing Then
                    If _CymeRioProfile._embedded.site._links IsNot Nothing Then
                        If _CymeRioProfile._embedded.site._links.accessPoints IsNot Nothing Then
                            Dim RequestParameters As New WebRequestHelper.RequestParameters With {
                                    .ContentType = WebRequestHelper.RequestContentType.TextHtml,
                                    .Url = _CymeRioProfile._embedded.site._links.accessPoints.href,
                                    .Method = WebRequestHelper.RequestMethod.HttpGet,
                                    .AllowRedirect = True
                                }

                            Dim retdat = _WebRequestHelper.MakeRequest(RequestParameters)
                            Dim AccessPoints() As AccessPoint = Nothing
                            Try
                                ' An unparseable list leaves AccessPoints Nothing, and no dialog
                                ' is shown.
                                AccessPoints = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AccessPoint())(retdat)
                            Catch ex As Exception
                            End Try
                            If AccessPoints IsNot Nothing Then
                                If AccessPoints.Count > 0 Then
                                    Dim SelectedAccessPonts As List(Of KeyValuePair(Of String, String))
                                    SelectedAccessPonts = New List(Of KeyValuePair(Of String, String))
                                    For Each itm In AccessPoints
                                        ' Key is the session token and value the label; for
                                        ' example idleTime 150 is divided by 60 and shown as "2.50
                                        ' minutes".
                                        SelectedAccessPonts.Add(New KeyValuePair(Of String, String)(itm.token, itm.productName & " - Idle Time: " & (itm.idleTime / 60).ToString("f2").Trim & " minutes"))
                                    Next
                                    ' The Async methods run this on thread-pool threads, so the
                                    ' dialog is shown on the calling form's thread through Invoke
                                    ' when one was supplied.
                                    If _CallingForm IsNot Nothing Then
                                        _CallingForm.Invoke(Sub() SelectedAccessPonts = Dialogs.ShowMultiSelectDialog("CymeRio concurrent licenses exceeded - select sessions to close", SelectedAccessPonts, False, True, True))
                                    Else
                                        SelectedAccessPonts = Dialogs.ShowMultiSelectDialog("CymeRio concurrent licenses exceeded - select sessions to close", SelectedAccessPonts, False, True, True)
                                    End If

                                    ' A Nothing return releases nothing; each selected token is
                                    ' sent in its own PUT with relinquishType ADMIN_FORCE and the
                                    ' profile's userName.
                                    If SelectedAccessPonts IsNot Nothing Then
                                        For Each item In SelectedAccessPonts
                                            Dim JSon As New Newtonsoft.Json.Linq.JObject()
                                            JSon.Add(New Newtonsoft.Json.Linq.JProperty("userName", _CymeRioProfile.userName))
                                            JSon.Add(New Newtonsoft.Json.Linq.JProperty("accessTokenId", item.Key))
                                            JSon.Add(New Newtonsoft.Json.Linq.JProperty("relinquishType", "ADMIN_FORCE"))

                                            RequestParameters = New WebRequestHelper.RequestParameters With {
                                                    .ContentType = WebRequestHelper.RequestContentType.Json,
                                                    .Url = ReleaseAccessPointURL,
                                                    .Data = JSon.ToString,
                                                    .Method = WebRequestHelper.RequestMethod.HttpPut,
                                                    .AllowRedirect = True
                                                }

                                            retdat = _WebRequestHelper.MakeRequest(RequestParameters)
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns every match for the VIN, limited to vehicles with repair data by the query string;
    ''' an empty response, a parse failure or a missing results array all give an empty list.
    ''' </summary>
    Public Function VINDecode(ByVal VIN As String) As List(Of Vehicle)
        Dim ret As New List(Of Vehicle)
        Dim url As String = VINDecodeURL & VIN & "?has-repair-data=true"

        Dim RequestParameters = New WebRequestHelper.RequestParameters With {.ContentType = WebRequestHelper.RequestContentType.Json, .Url = url, .Method = WebRequestHelper.RequestMethod.HttpGet, .AllowRedirect = True, .Referer = Referrer, .Accept = Accept}
        Dim retdat = MakeRequest(RequestParameters)

        Dim VINDecodeResult As New VINDecodeResult
        If retdat <> String.Empty Then
            Try
                VINDecodeResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of VINDecodeResult)(retdat)
                ret = VINDecodeResult.results.ToList
            Catch ex As Exception

            End Try
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Takes the first decoded match without asking the user, and clears both per-vehicle caches
    ''' even when there is no match, in which case the selected vehicle becomes Nothing. Unlike
    ''' SetVehicle it does not require login.
    ''' </summary>
    Public Function GetFirstVehicle(ByVal VIN As String) As Vehicle
        Dim Vehicles = VINDecode(VIN)
        _Specifications = Nothing
        _ServiceReminderIndicators = Nothing
        If Vehicles.Count > 0 Then
            _Vehicle = Vehicles(0)
        Else
            _Vehicle = Nothing
        End If
        Return _Vehicle
    End Function

    ''' <summary>
    ''' Loads the vehicle's home page and puts a fixed Popular Information group first. Returns an
    ''' empty result when no vehicle is set or the fetch fails, and raises GetDataComplete in every
    ''' case; the page is not added to navigation history.
    ''' </summary>
    Public Function GetVehicleHomePage() As CymeRioResult
        Dim ret As New CymeRioResult
        Dim searchResult = GetStandardData(VehicleHomePageUrl)
        If searchResult IsNot Nothing Then
            ret = searchResult.toCymeRioResults
            If ret IsNot Nothing Then
                Dim Popular = New CymeRioResult
                Popular.Name = "Popular Information"

                ' These links keep their {carid} placeholder; it is filled when the caller passes
                ' the node's URL to GetData.
                Popular.ChildCymeRioResultList.Add(New CymeRioResult("Diagnostic Trouble Codes", "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/components/3926/itypes/6/?flatten=true"))
                Popular.ChildCymeRioResultList.Add(New CymeRioResult("Service Tables", "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/components/3074/itypes/334/?flatten=true"))
                Popular.ChildCymeRioResultList.Add(New CymeRioResult("TSBs", "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/components/1/itypes/100/?flatten=true"))
                Popular.ChildCymeRioResultList.Add(New CymeRioResult("Diagrams", "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/components/1/itypes/7/?flatten=true"))
                Popular.ChildCymeRioResultList.Add(New CymeRioResult("Specifications", SpecificationsURL))
                Popular.ChildCymeRioResultList.Add(New CymeRioResult("Parts and Labor", "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/search/*/show_itypes/189"))
                Popular.ChildCymeRioResultList.Add(New CymeRioResult("Maintenance", "https://my.cymerio.com/ADAG/repair/ADConnect/v5/carids/{carid}/components/3074/?flatten=true"))

                ' Inserted after toCymeRioResults, so it stays first regardless of the sorted or
                ' server order of the other groups.
                ret.ChildCymeRioResultList.Insert(0, Popular)

            End If
        End If
        RaiseEvent GetDataComplete(ret)
        Return ret
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread; the result arrives only through GetDataComplete, raised on
    ''' that thread.
    ''' </summary>
    Public Sub GetVehicleHomePageAsync()
        ThreadPool.QueueUserWorkItem(Sub() GetVehicleHomePage())
    End Sub

    ''' <summary>
    ''' Adds the URL to navigation history.
    ''' </summary>
    Public Function GetData(ByVal Url As String) As CymeRioResult
        Return GetData(Url, True)
    End Function

    Public Sub GetDataAsync(ByVal Url As String)
        ThreadPool.QueueUserWorkItem(Sub() GetData(Url))
    End Sub

    ''' <summary>
    ''' Returns Nothing without a request when not logged in; the raised event and the return value
    ''' carry the same object.
    ''' </summary>
    Public Function GetSearchSuggestions(ByVal SearchText As String) As SearchSuggestions
        Dim Ret As SearchSuggestions = Nothing
        If _IsLoggedIn Then
            Dim RequestParameters = New WebRequestHelper.RequestParameters
            RequestParameters.ContentType = WebRequestHelper.RequestContentType.Json
            RequestParameters.Url = String.Format(SearchSuggestionsUrl, HttpHelper.UrlEncode(SearchText))
            RequestParameters.Method = WebRequestHelper.RequestMethod.HttpGet
            RequestParameters.AllowRedirect = True
            RequestParameters.Referer = Referrer
            RequestParameters.Accept = Accept

            Dim retdat = MakeRequest(RequestParameters)

            If retdat <> String.Empty Then
                Try
                    Ret = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SearchSuggestions)(retdat)
                Catch ex As Exception

                End Try
            End If

        End If
        RaiseEvent GetSearchSuggestionsComplete(Ret)
        Return Ret

    End Function

    Public Sub GetSearchSuggestionsAsync(ByVal SearchText As String)
        ThreadPool.QueueUserWorkItem(Sub() GetSearchSuggestions(SearchText))
    End Sub

    ''' <summary>
    ''' Adds Url to history before fetching, so a failed fetch still becomes a GoBack step. GoBack
    ''' passes False so that revisiting a page does not add it again.
    ''' </summary>
    Public Function GetData(ByVal Url As String, ByVal TrackHistory As Boolean) As CymeRioResult
        If TrackHistory Then
            _NavigationHistory.Add(Url)
        End If

        Dim ret As New CymeRioResult
        Dim searchResult = GetStandardData(Url)
        If searchResult IsNot Nothing Then
            ret = searchResult.toCymeRioResults
        End If
        RaiseEvent GetDataComplete(ret)
        Return ret
    End Function

    ''' <summary>
    ''' Looks up the stored vehicle, decodes its VIN and selects a match, asking the user when there
    ''' is not exactly one. Returns False without changing the current vehicle when not logged in,
    ''' when the stored vehicle has no VIN, or when nothing is chosen; on success both per-vehicle
    ''' caches are cleared.
    ''' </summary>
    Public Function SetVehicle(ByVal Vehicle As VehicleItem) As Boolean
        Dim ret As Boolean = False
        If _IsLoggedIn Then
            Vehicle = ShopManagement.Instance.GetVehicle(Vehicle)
            If Vehicle.VIN <> String.Empty Then
                Dim Vehicles = VINDecode(Vehicle.VIN)
                Dim Veh As Vehicle = Nothing
                ' Zero matches also reach the selection dialog, with an empty list.
                If Vehicles.Count = 1 Then
                    Veh = Vehicles(0)
                Else
                    ' multiple match vin, ask the user which one
                    ' put in the name/description of each then the id which is used to set the carid
                    Dim vehicleList = New List(Of KeyValuePair(Of String, String))
                    For Each vin In Vehicles
                        vehicleList.Add(New KeyValuePair(Of String, String)(vin.carid, vin.description))
                    Next
                    Dim result As KeyValuePair(Of String, String)
                    If _CallingForm IsNot Nothing Then
                        _CallingForm.Invoke(Sub() result = Dialogs.ShowListSelectDialog("Select the vehicle", vehicleList))
                    Else
                        result = Dialogs.ShowListSelectDialog("Select the vehicle", vehicleList)
                    End If

                    ' A pair whose Key is Nothing, including the default pair, selects no vehicle;
                    ' otherwise the key is matched back to its vehicle by carid.
                    If result.Key IsNot Nothing Then
                        For Each vin In Vehicles
                            If vin.carid = result.Key Then
                                Veh = vin
                                Exit For
                            End If
                        Next
                    End If
                End If
                If Veh IsNot Nothing Then
                    _Specifications = Nothing
                    _ServiceReminderIndicators = Nothing
                    _Vehicle = Veh
                    ret = True
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Single fetch path for page data: fills placeholders, requests JSON, parses it into a
    ''' SearchResult, logs the raw text, and rewrites article and content HTML so images point to
    ''' local copies. Returns Nothing when no vehicle is selected, the response is empty, or parsing
    ''' fails; an exception after parsing still returns the parsed result with its HTML only partly
    ''' processed.
    ''' </summary>
    Private Function GetStandardData(ByVal Url As String) As SearchResult

        If _Vehicle Is Nothing Then Return Nothing
        RaiseEvent GetDataStarted()
        ' Every {carid} in the URL is replaced, including those left in fixed links such as the
        ' Popular Information entries and the search template.
        Url = Url.Replace("{carid}", _Vehicle.carid)
        ' Links inside responses may use the "about:/ADAG" form; this makes them absolute before
        ' the request.
        Url = Url.Replace("about:/ADAG", BaseURL)

        Dim RequestParameters = New WebRequestHelper.RequestParameters With {.ContentType = WebRequestHelper.RequestContentType.Json, .Url = Url, .Method = WebRequestHelper.RequestMethod.HttpGet, .AllowRedirect = True, .Referer = Referrer, .Accept = Accept}
        Dim retdat = MakeRequest(RequestParameters)

        Dim SearchResult As SearchResult = Nothing
        If retdat <> String.Empty Then
            Try
                SearchResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SearchResult)(retdat)
                ' If the parse gave Nothing, this assignment throws and the Catch returns Nothing.
                SearchResult.url = Url
                DebugHelper.WriteLog(retdat & Environment.NewLine & Environment.NewLine & Environment.NewLine & Environment.NewLine & Environment.NewLine & Environment.NewLine)
                If SearchResult IsNot Nothing Then
                    If SearchResult._embedded IsNot Nothing Then
                        If SearchResult._embedded.data.article IsNot Nothing Then
                            ' Images are downloaded before the full-size caption text is removed,
                            ' both here and for the page content below.
                            SearchResult._embedded.data.article.content = DownloadImages(SearchResult._embedded.data.article.content)
                            SearchResult._embedded.data.article.content = ConvertClickForImage(SearchResult, SearchResult._embedded.data.article.content)
                        End If
                        If SearchResult._embedded.data.content IsNot Nothing Then
                            SearchResult._embedded.data.content = DownloadImages(SearchResult._embedded.data.content)
                            SearchResult._embedded.data.content = ConvertClickForImage(SearchResult, SearchResult._embedded.data.content)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
        Return SearchResult
    End Function

    ''' <summary>
    ''' Finds a link in the note with Utilities.GetHrefLink and, when there is one, turns every
    ''' "/ADAG" into the absolute base and decodes "&amp;amp;"; an empty string means the note has
    ''' no link.
    ''' </summary>
    Private Shared Function GetURLFromNote(ByVal Note As String) As String
        Dim ret As String = Utilities.GetHrefLink(Note)
        If ret <> String.Empty Then
            ret = ret.Replace("/ADAG", BaseURL).Replace("&amp;", "&")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Removes every occurrence of the caption text from the content.
    ''' </summary>
    Private Function ConvertClickForImage(ByVal SearchResult As SearchResult, ByVal Content As String) As String

        If Content.Contains("Click for full-size image") Then
            Content = Content.Replace("Click for full-size image", "")
        End If

        Return Content
    End Function

    ''' <summary>
    ''' Scans src=" attributes, downloads each image whose path starts with "/ADAG" into a temp
    ''' cache folder under a new GUID name, and points the HTML at the local file when the download
    ''' succeeds. Other sources are left as they are.
    ''' </summary>
    Private Function DownloadImages(ByVal Html As String) As String

        Dim strLead As String = "src=" & Chr(34)
        Dim strEnd As String = Chr(34)

        If Html.Contains(strLead) AndAlso Html.Contains(strLead) Then
            Dim EmptySrcFound As Boolean = False
            Dim position As Integer = 0
            ' Caps the scan at 200 src attributes per page, counting skipped and failed ones.
            Dim MaxImages As Integer = 200
            Dim total As Integer = 0
            Do
                total = total + 1

                position = Html.IndexOf(strLead, position)
                Dim strHref As String = ParseHelper.GetStringBetween(Html, strLead, strEnd, position)
                ' An empty attribute value ends the scan.
                If strHref <> String.Empty Then
                    position = position + strLead.Length
                    If strHref.StartsWith("/ADAG") Then
                        Dim StartURL As String = "https://my.cymerio.com" & strHref
                        Dim Directory As String = FileHelper.GetTempDirectory("CymeRioImageCache")
                        Dim FileName As String = Guid.NewGuid.ToString
                        Dim EndURL As String = Directory & FileName
                        ' Images under an "/svgs/" path get an .svg extension; the rest keep the
                        ' bare GUID name.
                        If strHref.Contains("/svgs/") Then
                            EndURL &= ".svg"
                        End If
                        Dim IsDownload As Boolean = False

                        Dim RequestParameters = New WebRequestHelper.RequestParameters With {.Url = StartURL, .Method = WebRequestHelper.RequestMethod.HttpGet, .AllowRedirect = True, .Referer = Referrer, .Accept = Accept, .IsDownload = True, .DownloadPathAndFileName = EndURL}

                        Dim retdat = _WebRequestHelper.MakeRequest(RequestParameters)
                        ' Only a numeric result above zero counts as a successful download;
                        ' anything else leaves the original src in place.
                        If IsNumeric(retdat) Then
                            If CInt(retdat) > 0 Then
                                IsDownload = True
                            End If
                        End If

                        If IsDownload Then
                            ' Replace changes every occurrence of the path in the HTML, so a
                            ' repeated image is downloaded once, since later copies no longer
                            ' start with "/ADAG"; the position then skips past the new local path.
                            Html = Html.Replace(strHref, EndURL)
                            position = position + EndURL.Length
                        End If
                    End If
                Else
                    EmptySrcFound = True
                End If

            Loop Until Html.IndexOf(strLead, position) = -1 Or EmptySrcFound Or total >= MaxImages
        End If
        Return Html

    End Function

    ''' <summary>
    ''' Inserts "/html_article/" before each "?" unless the URL already contains html_article; for
    ''' example ".../components/5?x=1" becomes ".../components/5/html_article/?x=1", and a URL
    ''' without "?" is unchanged.
    ''' </summary>
    Private Shared Function AddHtmlArticleToURL(ByVal URL) As String
        If Not URL.Contains("html_article") Then
            URL = URL.Replace("?", "/html_article/?")
        End If
        Return URL
    End Function

    ''' <summary>
    ''' Cached per vehicle and cleared by GetFirstVehicle and SetVehicle.
    ''' </summary>
    Private _Specifications As List(Of CymeRioResult)

    ''' <summary>
    ''' Fetches the specifications search through GetData, so it is added to navigation history and
    ''' raises GetDataComplete, then returns the children of the first group, or Nothing when there
    ''' is none.
    ''' </summary>
    Public Function GetSpecifications() As List(Of CymeRioResult)
        Dim ret As List(Of CymeRioResult) = Nothing
        Dim Specifications = GetData(SpecificationsURL)
        If Specifications IsNot Nothing Then
            If Specifications.ChildCymeRioResultList IsNot Nothing AndAlso Specifications.ChildCymeRioResultList.Count > 0 Then
                ret = Specifications.ChildCymeRioResultList(0).ChildCymeRioResultList
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Finds "Engine Oil" under "Fluid Types and Capacities" in the specifications, fetches that
    ''' node's page and returns its article HTML styled; every failure along the way returns the
    ''' styled fallback message instead.
    ''' </summary>
    Public Function GetFluidCapacitiesHtml() As String
        Dim ret As String = "Could not find the fluid specifications for this vehicle"

        ' Specifications are loaded once per vehicle, and SetVehicle and GetFirstVehicle reset the
        ' cache; a Nothing result is not kept, so the next call tries again.
        If _Specifications Is Nothing Then
            _Specifications = GetSpecifications()
        End If

        If _Specifications Is Nothing Then
            Return StyleHtml(ret)
        End If

        Dim FluidsSpecificationsNode = CymeRioResult.FindCymeRioNode(_Specifications, FLUIDSPECIFICATIONS)
        If FluidsSpecificationsNode Is Nothing Then
            Return StyleHtml(ret)
        End If
        Dim EngineOilNode = CymeRioResult.FindCymeRioNode(FluidsSpecificationsNode.ChildCymeRioResultList, FLUIDSENGINEOIL)

        If EngineOilNode IsNot Nothing Then
            If EngineOilNode.URL IsNot Nothing Then
                Dim URL = EngineOilNode.URL
                URL = AddHtmlArticleToURL(URL)
                Dim RequestParameters As New WebRequestHelper.RequestParameters With {.ContentType = WebRequestHelper.RequestContentType.TextHtml, .Url = EngineOilNode.URL, .Method = WebRequestHelper.RequestMethod.HttpGet, .AllowRedirect = True, .Accept = Accept}
                Dim retdat = MakeRequest(RequestParameters)
                Dim Article As New FluidCapacitiesArticle
                If retdat <> String.Empty Then
                    Try
                        Article = Newtonsoft.Json.JsonConvert.DeserializeObject(Of FluidCapacitiesArticle)(retdat)
                        ' Only a fully populated _embedded.data.article replaces the fallback
                        ' text; a swallowed parse error also keeps it.
                        If Article IsNot Nothing AndAlso Article._embedded IsNot Nothing AndAlso Article._embedded.data IsNot Nothing AndAlso Article._embedded.data.article IsNot Nothing Then
                            ret = Article._embedded.data.article.content
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If

        Return StyleHtml(ret)

    End Function

    ''' <summary>
    ''' Wraps body HTML in a full page with the shared stylesheet and makes service links absolute.
    ''' When the body is valid XML whose DataSet has a mileage_header or component table, that table
    ''' is first rendered as HTML; otherwise the body passes through unchanged. A failure while
    ''' rendering keeps the original body, because BodyHtml is replaced only after the loops finish.
    ''' </summary>
    Public Shared Function StyleHtml(ByVal BodyHtml As String) As String

        If XmlHelper.IsValidXml(BodyHtml) Then
            Try
                Dim ds As DataSet = XmlHelper.ConvertXmlToDataset(BodyHtml)
                Dim tmp As String = String.Empty
                'mileage_header is the intervals
                If ds.Tables.Contains("mileage_header") Then
                    ' For each interval, components with the same mileage_header_id are listed
                    ' with the first matching operation name; for example header "30000" (id 1),
                    ' component "Oil filter" (component_id 7, header 1) and operation "Replace"
                    ' (component 7) give "<br/><strong>30000</strong><br/><ul><li>Oil filter
                    ' (Replace)</li><br/></ul>".
                    For Each dRow As DataRow In ds.Tables("mileage_header").Rows()
                        tmp &= String.Format("<br/><strong>{0}</strong><br/><ul>", dRow("name"))
                        'Process components
                        For Each dcRow As DataRow In ds.Tables("component").Rows()
                            If dcRow("mileage_header_id") = dRow("mileage_header_id") Then
                                tmp += "<li>" & dcRow("name")
                                For Each doRow As DataRow In ds.Tables("operation").Rows()
                                    If doRow("component_id") = dcRow("component_id") Then
                                        tmp &= String.Format(" ({0})", doRow("name"))
                                        Exit For
                                    End If
                                Next
                                tmp += "</li><br/>"
                            End If
                        Next
                        tmp &= "</ul>"
                    Next

                    BodyHtml = tmp
                ElseIf ds.Tables.Contains("component") Then
                    ' Without intervals, each component becomes one line followed by every
                    ' operation whose operation_id matches the component's, not only the first,
                    ' such as "Brake pads (Inspect)<br/>".
                    For Each dRow As DataRow In ds.Tables("component").Rows()
                        tmp = tmp + dRow("name")
                        For Each doRow As DataRow In ds.Tables("operation").Rows()
                            If doRow("operation_id") = dRow("operation_id") Then
                                tmp &= String.Format(" ({0})", doRow("name"))
                            End If
                        Next
                        tmp = tmp + "<br/>"
                    Next
                    BodyHtml = tmp
                End If
            Catch ex As Exception

            End Try
        End If

        Dim Html As String = String.Empty
        Html &= "  <!DOCTYPE html>"
        Html &= " <html>"
        Html &= " <head>"
        Html &= "   <link rel=" & Chr(34) & "stylesheet" & Chr(34) & " href=" & Chr(34) & "https://portal.example/Portal/style.css" & Chr(34) & ">"
        Html &= " </head>"
        Html &= " <body>"
        ' Quoted root-relative "/ADAG" links are made absolute and "&amp;" is decoded, so links
        ' work outside the service site.
        Html &= BodyHtml.Replace("""/ADAG", """https://my.cymerio.com/ADAG").Replace("&amp;", "&")
        Html &= " </body>"
        Html &= " </html> "


        Return Html

    End Function

    ''' <summary>
    ''' Finds the service-reminder reset procedure: first by walking pages from the oil change
    ''' reminder lamp, then, if no article came back, from the maintenance required lamp node. Each
    ''' walk follows keyword-matched links until a page yields an article or no match, for at most
    ''' 11 fetches, and keeps the last page's article. Returns a styled fallback message when the
    ''' indicators cannot be loaded or no article is found.
    ''' </summary>
    Public Function GetResetHtml() As String
        Dim Article As String = ""
        Dim URL As String = String.Empty
        Dim boolContinue As Boolean = False
        Dim intTotal As Integer = 0
        If _ServiceReminderIndicators Is Nothing Then
            GetServiceReminderIndicators()
        End If
        If _ServiceReminderIndicators Is Nothing Then
            Return StyleHtml("Could not find the reset procedure for this vehicle")
        End If
        Dim KeyWordSearchResult As New KeyWordSearchResult
        ' The lamp node only needs to exist; the walk starts from the fixed
        ' OilChangeReminderLampURL, not from the node's URL.
        Dim OilChangeReminderLamp = CymeRioResult.FindCymeRioNode(_ServiceReminderIndicators, SERVICEOILCHANGEREMINDERLAMP)
        If OilChangeReminderLamp IsNot Nothing Then
            URL = OilChangeReminderLampURL.Replace("{carid}", _Vehicle.carid)
            intTotal = 0
            boolContinue = True
            While boolContinue
                Dim standarad_search = GetStandardData(URL)
                KeyWordSearchResult = CheckSearchResultForKeyWords(standarad_search, OilChangeKeyWords)
                With KeyWordSearchResult
                    ' The next URL comes from the matched link; when nothing matched, URL is empty
                    ' and boolContinue is False, so the loop ends with whatever article this page
                    ' gave.
                    URL = .URL
                    Article = .ArticleHTML
                    boolContinue = .boolContinue
                End With
                intTotal = intTotal + 1
                If intTotal > 10 Then
                    'added this to prevent infinite loop and freeze up the system.
                    boolContinue = False
                End If
            End While
        End If

        ' An empty article after the first walk, or no oil lamp node at all, moves on to the
        ' maintenance lamp, whose walk starts from its node's own URL.
        If Article = "" Then
            Dim MaintenanceRequiredLamp = CymeRioResult.FindCymeRioNode(_ServiceReminderIndicators, MAINTENANCEREQUIREDLAMPINDICATOR)
            If MaintenanceRequiredLamp IsNot Nothing Then
                URL = MaintenanceRequiredLamp.URL
                boolContinue = True
                intTotal = 0
                While boolContinue
                    Dim standarad_search = GetStandardData(URL)
                    KeyWordSearchResult = CheckSearchResultForKeyWords(standarad_search, MaintenanceRequiredKeyWords)
                    With KeyWordSearchResult
                        URL = .URL
                        Article = .ArticleHTML
                        boolContinue = .boolContinue
                    End With
                    intTotal = intTotal + 1
                    If intTotal > 10 Then
                        'added this to prevent infinite loop and freeze up the system.
                        boolContinue = False
                    End If
                End While
            End If

        End If
        If Article = "" Then
            Article = "Could not find the reset procedure for this vehicle"
        End If
        Return StyleHtml(Article)
    End Function

    ''' <summary>
    ''' Search results load like any page, so {carid} is filled in GetStandardData and the search is
    ''' added to navigation history.
    ''' </summary>
    Public Function DoCymeRioSearch(ByVal SearchString As String) As CymeRioResult
        Dim url As String = SearchURL.Replace("{search}", HttpHelper.UrlEncode(SearchString))
        Return GetData(url)
    End Function
    ''' <summary>
    ''' Builds the same URL on the calling thread and fetches it on a thread-pool thread; results
    ''' arrive through GetDataComplete.
    ''' </summary>
    Public Sub DoCymeRioSearchAsync(ByVal SearchString As String)
        Dim url As String = SearchURL.Replace("{search}", HttpHelper.UrlEncode(SearchString))
        ThreadPool.QueueUserWorkItem(Sub() GetData(url))
    End Sub

    ''' <summary>
    ''' Reads one page: an article is taken as ArticleHTML and no items are scanned; otherwise
    ''' information types, then non-standard items, are checked in order and the first item with an
    ''' accepted keyword supplies the link to follow. When nothing is accepted, the result for the
    ''' last item checked is returned, with boolContinue False and no URL.
    ''' </summary>
    Private Function CheckSearchResultForKeyWords(ByVal SearchResult As SearchResult, KeyWords As List(Of KeyWord)) As KeyWordSearchResult
        Dim ret As New KeyWordSearchResult
        If SearchResult IsNot Nothing Then
            If SearchResult._embedded IsNot Nothing Then
                If SearchResult._embedded.data IsNot Nothing Then
                    If SearchResult._embedded.data.article IsNot Nothing Then
                        ret.ArticleHTML = SearchResult._embedded.data.article.content
                    End If
                    If ret.ArticleHTML = String.Empty Then
                        If SearchResult._embedded.data.informationTypes IsNot Nothing Then
                            If SearchResult._embedded.data.informationTypes.Count > 0 Then
                                For Each itm In SearchResult._embedded.data.informationTypes
                                    ret = CheckKeywords(itm, KeyWords)
                                    If ret.boolContinue Then
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Non-standard items are scanned only when the information types gave neither
                    ' an article nor a link.
                    If ret.ArticleHTML = String.Empty AndAlso ret.boolContinue = False Then
                        If SearchResult._embedded.data.nonStandards IsNot Nothing Then
                            If SearchResult._embedded.data.nonStandards.Count > 0 Then
                                For Each itm In SearchResult._embedded.data.nonStandards
                                    ret = CheckKeywords(itm, KeyWords)
                                    If ret.boolContinue Then
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Tries each keyword in list order against the item's title and stops at the first hit: an
    ''' Exclude hit returns boolFound True but no link, rejecting the item, and any other hit
    ''' returns boolContinue True with the item's self href.
    ''' </summary>
    Private Function CheckKeywords(ByVal CymeRioDataType As ICymeRioDataType, ByVal KeyWords As List(Of KeyWord)) As KeyWordSearchResult
        Dim ret As New KeyWordSearchResult
        For Each keyWord In KeyWords
            If keyWord.Exact Then
                If CymeRioDataType.title.ToLower = keyWord.Word Then
                    ret.boolFound = True
                End If
            Else
                If CymeRioDataType.title.ToLower.Contains(keyWord.Word) Then
                    ret.boolFound = True
                End If
            End If
            If ret.boolFound Then
                If Not keyWord.Exclude Then
                    ret.boolContinue = True
                    ret.URL = CymeRioDataType._links.self.href
                End If
                Exit For
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Per-vehicle cache filled by GetServiceReminderIndicators and cleared by GetFirstVehicle and
    ''' SetVehicle; Nothing means not yet loaded or the last load failed.
    ''' </summary>
    Private _ServiceReminderIndicators As List(Of CymeRioHelper.CymeRioResult)
    ''' <summary>
    ''' Loads the reminder-indicator components into a list sorted by title, with duplicate titles
    ''' merged into the first one; the cache is overwritten even when the load fails, which leaves
    ''' it Nothing.
    ''' </summary>
    Public Function GetServiceReminderIndicators() As List(Of CymeRioResult)
        Dim vSearchResult = GetStandardData(ServiceReminderIndicatorURL)
        Dim Indicators As List(Of CymeRioResult) = Nothing

        If vSearchResult IsNot Nothing AndAlso vSearchResult._embedded IsNot Nothing AndAlso vSearchResult._embedded.data IsNot Nothing AndAlso vSearchResult._embedded.data.components IsNot Nothing Then
            Indicators = New List(Of CymeRioResult)
            For Each itm In vSearchResult._embedded.data.components
                CymeRioResult.AddCymeRioResultNode(Indicators, itm.title, itm._links.self.href)
            Next
        End If
        _ServiceReminderIndicators = Indicators
        Return Indicators
    End Function

    ''' <summary>
    ''' Steps back one page: with history [A, B, C], C is removed and B is fetched without being
    ''' re-added, leaving [A, B]. With one entry or none, history is cleared and the home page is
    ''' shown.
    ''' </summary>
    Public Function GoBack() As CymeRioResult
        If _NavigationHistory.Count <= 1 Then
            _NavigationHistory.Clear()
            Return GetVehicleHomePage()
        Else
            Dim PreviousUrl As String = _NavigationHistory(_NavigationHistory.Count - 2)
            _NavigationHistory.RemoveAt(_NavigationHistory.Count - 1)
            Return GetData(PreviousUrl, False)
        End If
    End Function

    ''' <summary>
    ''' The fetched page arrives through GetDataComplete, raised on a thread-pool thread.
    ''' </summary>
    Public Sub GoBackAsync()
        ThreadPool.QueueUserWorkItem(Sub() GoBack())
    End Sub

End Class
