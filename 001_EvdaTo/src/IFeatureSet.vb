''' <summary>
''' Each member is a read-only switch for one licensed feature; the implementing class alone sets
''' the values.
''' </summary>
Public Interface IFeatureSet

#Region "Core Features"


    ''' <summary>
    ''' Switch for saving core settings asynchronously.
    ''' </summary>
    ReadOnly Property CoreSaveSettingsAsync As Boolean

#End Region

#Region "Message Manager"


    ''' <summary>
    ''' Message Manager switches follow.
    ''' </summary>
    ReadOnly Property MessageManagerQuickMessage As Boolean


    ReadOnly Property MessageManagerSwitchPhoneNumber As Boolean


    ''' <summary>
    ''' Defines if the user is able to toggle on the Hiding of certain phone numbers
    ''' </summary>
    ReadOnly Property MessageManagerDisplayPhoneLabels As Boolean


    ''' <summary>
    ''' Defines if the user is able to toggle on the option to merge Chat Messages with other users
    ''' </summary>
    ReadOnly Property MessageManagerTeamChat As Boolean


    ReadOnly Property MessageManagerIndividualChat As Boolean


    ReadOnly Property MessageManagerStatusTracker As Boolean

#End Region


#Region "Lube Sticker"

    ''' <summary>
    ''' Lube Sticker switches follow.
    ''' </summary>
    ReadOnly Property LubeStickerAdvancedScheduling As Boolean


    ''' <summary>
    ''' Defines if the MPI or other recommendations are applied based on the mileage/Make/Model
    ''' </summary>
    ReadOnly Property LubeStickerRecommendations As Boolean

#End Region

#Region "ReportPro"


    ''' <summary>
    ''' ReportPro switches follow, each gating one tool.
    ''' </summary>
    ReadOnly Property ReportProCustomCommisionReport As Boolean


    ''' <summary>
    ''' Enables the category tools section on the edit menu
    ''' </summary>
    ReadOnly Property ReportProCategoryTools As Boolean


    ''' <summary>
    ''' Enables the goodyear tools section on the edit menu
    ''' </summary>
    ReadOnly Property ReportProGoodyearTools As Boolean


    ''' <summary>
    ''' Enabled the Inspection Publishing Tool
    ''' Pushing from ReportPro to Solomon as a FE
    ''' </summary>
    ReadOnly Property ReportProInspectionPublish As Boolean


    ''' <summary>
    ''' Enabled the associate inspection score cards for data gathering
    ''' </summary>
    ReadOnly Property ReportProInspectionScoreCard As Boolean


    ''' <summary>
    ''' Enables Inspection Report Cards which give employees the ability to rate Items
    ''' First used for textile to give every FE a score
    ''' </summary>
    ReadOnly Property ReportProInspectionReportCard As Boolean


    ReadOnly Property ReportProPriceListImport As Boolean


    ''' <summary>
    ''' Enables the querybuilder that uses Metadata to build queries
    ''' </summary>
    ReadOnly Property ReportProQueryBuilder As Boolean


    ''' <summary>
    ''' Enables Revision tracking on inspections
    ''' </summary>
    ReadOnly Property ReportProRevisions As Boolean

    ''' <summary>
    ''' Switch for moving vehicle history in ReportPro.
    ''' </summary>
    ReadOnly Property ReportProVehicleHistoryMove As Boolean

    ''' <summary>
    ''' ReportPRO has a workflow designer built in
    ''' This enables it
    ''' </summary>
    ReadOnly Property ReportProWorkFlowManager As Boolean


#End Region


#Region "WelcomeStation"

    ''' <summary>
    ''' Enables the Welcome station to be activated
    ''' </summary>
    ReadOnly Property WelcomeStation As Boolean


    ''' <summary>
    ''' Required for the Welcome station to work
    ''' </summary>
    ReadOnly Property CloudClient As Boolean


#End Region

End Interface
