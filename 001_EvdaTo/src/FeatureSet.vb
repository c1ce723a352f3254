''' <summary>
''' Fixed feature flags: every property returns a constant, so turning a module on or off means
''' editing this class and rebuilding. The class holds no state, so the constructor has nothing to
''' set up. Anything reading IFeatureSet through this class sees the same answers for the life of
''' the process.
''' </summary>
Public Class FeatureSet
    Implements IFeatureSet

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This flag and every one down to WelcomeStation return True, so all of those modules are
    ''' reported as enabled.
    ''' </summary>
    Public ReadOnly Property CoreSaveSettingsAsync As Boolean Implements IFeatureSet.CoreSaveSettingsAsync
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property LubeStickerAdvancedScheduling As Boolean Implements IFeatureSet.LubeStickerAdvancedScheduling
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property LubeStickerRecommendations As Boolean Implements IFeatureSet.LubeStickerRecommendations
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property MessageManagerDisplayPhoneLabels As Boolean Implements IFeatureSet.MessageManagerDisplayPhoneLabels
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property MessageManagerIndividualChat As Boolean Implements IFeatureSet.MessageManagerIndividualChat
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property MessageManagerQuickMessage As Boolean Implements IFeatureSet.MessageManagerQuickMessage
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property MessageManagerStatusTracker As Boolean Implements IFeatureSet.MessageManagerStatusTracker
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property MessageManagerSwitchPhoneNumber As Boolean Implements IFeatureSet.MessageManagerSwitchPhoneNumber
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property MessageManagerTeamChat As Boolean Implements IFeatureSet.MessageManagerTeamChat
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProCategoryTools As Boolean Implements IFeatureSet.ReportProCategoryTools
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProCustomCommisionReport As Boolean Implements IFeatureSet.ReportProCustomCommisionReport
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProGoodyearTools As Boolean Implements IFeatureSet.ReportProGoodyearTools
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProInspectionPublish As Boolean Implements IFeatureSet.ReportProInspectionPublish
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProInspectionReportCard As Boolean Implements IFeatureSet.ReportProInspectionReportCard
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProInspectionScoreCard As Boolean Implements IFeatureSet.ReportProInspectionScoreCard
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProPriceListImport As Boolean Implements IFeatureSet.ReportProPriceListImport
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProQueryBuilder As Boolean Implements IFeatureSet.ReportProQueryBuilder
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProRevisions As Boolean Implements IFeatureSet.ReportProRevisions
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProVehicleHistoryMove As Boolean Implements IFeatureSet.ReportProVehicleHistoryMove
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property ReportProWorkFlowManager As Boolean Implements IFeatureSet.ReportProWorkFlowManager
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' CloudClient is the only flag in this set that returns False, so it is the only module this
    ''' class reports as disabled.
    ''' </summary>
    Public ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
        Get
            Return False
        End Get
    End Property

End Class
