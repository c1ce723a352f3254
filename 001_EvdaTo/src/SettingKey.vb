''' <summary>
''' Defines the dotted names of settings as strings. Each name starts with BOT. followed by an area
''' segment such as General, MessageManager, LubeSticker, ReportPro, Kiosk, Mobile or Report. The
''' class holds no setting values and has no methods; it only gives each name a member to be
''' referenced by. The heading comments are for reading only, and a lookup sees nothing but the
''' string. The first block is declared Const, so its text is copied into callers when they compile.
''' Everything after it is a Shared field that is read from this class at run time, and because
''' those fields are not ReadOnly, any code can assign them.
''' </summary>
Public Class SettingKey

	''' <summary>
	''' The string is the key, and the member name is only a handle for it. Most strings repeat the
	''' member name after the area segment, but several below differ, so compare the strings, not
	''' the member names, when searching for a key.
	''' </summary>
	Public Const WeeklyLastDate As String = "BOT.General.WeeklyLastDate"
	Public Const DailyLastDate As String = "BOT.General.DailyLastDate"
	Public Const ProductKey As String = "BOT.General.ProductKey"

	'MessageManager
	Public Const AutoCheckComputer As String = "BOT.MessageManager.General.AutoCheckComputer"
	''' <summary>
	''' The member above has an extra General segment inside MessageManager, so its key has four
	''' segments where its neighbours have three. From here on, the one-letter prefixes on the
	''' member names appear unchanged in the key text.
	''' </summary>
	Public Const bIncludeApptTime As String = "BOT.MessageManager.bIncludeApptTime"
	''' <summary>
	''' The same final segment, bIncludeLicense, is also used under the LubeSticker area. The two
	''' are still distinct keys because their area segments differ.
	''' </summary>
	Public Const bIncludeLicense As String = "BOT.MessageManager.bIncludeLicense"
	Public Const bIncludeUnit As String = "BOT.MessageManager.bIncludeUnit"
	Public Const bReplyC As String = "BOT.MessageManager.bReplyC"
	''' <summary>
	''' The member name ends in Optin, but the key ends in OptIn. Any lookup made through this
	''' member uses the key's casing, whatever the member is called.
	''' </summary>
	Public Const bRequireOptin As String = "BOT.MessageManager.bRequireOptIn"
	Public Const dLastAutoText As String = "BOT.MessageManager.dLastAutoText"
	Public Const dLastOptInDate As String = "BOT.MessageManager.dLastOptInDate"
	Public Const iDaysAdvance As String = "BOT.MessageManager.iDaysAdvance"
	Public Const iMaxMsg As String = "BOT.MessageManager.iMaxMsg"
	Public Const iNewMsgCheck As String = "BOT.MessageManager.iNewMsgCheck"
	Public Const IsLegacySettings As String = "BOT.MessageManager.IsLegacySettings"
	''' <summary>
	''' The key ends in IsTeamChatEnable, without the d in the member name. Renaming the member
	''' leaves the key as it is, while editing the string changes which entry is addressed.
	''' </summary>
	Public Const IsTeamChatEnabled As String = "BOT.MessageManager.IsTeamChatEnable"
	Public Const Language As String = "BOT.MessageManager.Language"
	Public Const LastCloudCheckDate As String = "BOT.MessageManager.LastCloudCheckDate"
	Public Const LastReviewCheckDate As String = "BOT.MessageManager.LastReviewCheckDate"
	Public Const LatestLoadDate As String = "BOT.MessageManager.LatestLoadDate"
	Public Const sAutoMessage As String = "BOT.MessageManager.sAutoMessage"
	Public Const sConfirm As String = "BOT.MessageManager.sConfirm"
	Public Const sConfirmedLabel As String = "BOT.MessageManager.sConfirmedLabel"
	Public Const sDeny As String = "BOT.MessageManager.sDeny"
	Public Const sKey As String = "BOT.MessageManager.sKey"
	Public Const sLastGuid As String = "BOT.MessageManager.sLastGuid"
	Public Const sMobileTitle1 As String = "BOT.MessageManager.sMobileTitle1"
	Public Const sMobileTitle2 As String = "BOT.MessageManager.sMobileTitle2"
	Public Const sMsgNum1 As String = "BOT.MessageManager.sMsgNum1"
	Public Const sMsgNum2 As String = "BOT.MessageManager.sMsgNum2"
	Public Const sMsgNum3 As String = "BOT.MessageManager.sMsgNum3"
	Public Const sOptInMessage As String = "BOT.MessageManager.sOptInMessage"
	Public Const sSendAt As String = "BOT.MessageManager.sSendAt"
	''' <summary>
	''' The member is named sToCountryCode, but its key ends in sToCountry.
	''' </summary>
	Public Const sToCountryCode As String = "BOT.MessageManager.sToCountry"

	'MessageManager - Settings higer than 1402
	Public Const IsAutoAppointmentEnabled As String = "BOT.MessageManager.IsAutoAppointmentEnabled"
	''' <summary>
	''' These are still Const, like everything from the top of the class through
	''' IsAutoRespondEnabled, so any edit to their strings takes effect in callers only after those
	''' callers are recompiled.
	''' </summary>
	Public Const IsStatusTrackerEnabled As String = "BOT.MessageManager.IsStatusTrackerEnabled"
	Public Const IsReviewManagerEnabled As String = "BOT.MessageManager.IsReviewManagerEnabled"
	Public Const IsAutoReviewEnabled As String = "BOT.MessageManager.IsAutoReviewEnabled"
	Public Const FacebookUrl As String = "BOT.MessageManager.FacebookUrl"
	Public Const GoogleUrl As String = "BOT.MessageManager.GoogleUrl"

	''' <summary>
	''' The member is ReviewMessage, but the key is ReviewRequestMessage.
	''' </summary>
	Public Const ReviewMessage As String = "BOT.MessageManager.ReviewRequestMessage"
	Public Const ReviewLastRefreshDate As String = "BOT.MessageManager.ReviewLastRefreshDate"

	''' <summary>
	''' Four StatusTracker keys share one prefix, and each is a separate key. The three ending in
	''' Date differ only in their middle words.
	''' </summary>
	Public Const StatusTrackerLastDate As String = "BOT.MessageManager.StatusTrackerLastDate"
	Public Const StatusTrackerLastUploadDate As String = "BOT.MessageManager.StatusTrackerLastUploadDate"
	Public Const StatusTrackerLastWorkOrderStatusDate As String = "BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate"
	Public Const StatusTrackerMessage As String = "BOT.MessageManager.StatusTrackerMessage"

	Public Const AutoRespondStartTime As String = "BOT.MessageManager.AutoRespondStartTime"
	Public Const AutoRespondEndTime As String = "BOT.MessageManager.AutoRespondEndTime"
	Public Const AutoRespondMessage As String = "BOT.MessageManager.AutoRespondMessage"
	''' <summary>
	''' IsAutoRespondEnabled is the last Const in the class. The ProdemandSettings block that
	''' follows starts the Shared fields.
	''' </summary>
	Public Const IsAutoRespondEnabled As String = "BOT.MessageManager.IsAutoRespondEnabled"

	' ProdemandSettings
	Public Shared CymeRioRepairPassword As String = "BOT.General.CymeRioRepairPassword"
	''' <summary>
	''' These keys sit in the General area, not in an area of their own. Their strings end in
	''' Username, with a lowercase n, while the member names use UserName.
	''' </summary>
	Public Shared CymeRioRepairUserName As String = "BOT.General.CymeRioRepairUsername"
	Public Shared InspectionCompetitorPassword As String = "BOT.General.InspectionCompetitorPassword"
	Public Shared InspectionCompetitorUserName As String = "BOT.General.InspectionCompetitorUsername"

	'LubeStickerPro
	Public Shared AppointmentNote As String = "BOT.LubeSticker.AppointmentNote"
	''' <summary>
	''' The LubeStickerPro heading is not part of the keys: every key in this block uses the
	''' LubeSticker area.
	''' </summary>
	Public Shared bAddApp As String = "BOT.LubeSticker.bAddApp"
	Public Shared bAddRec As String = "BOT.LubeSticker.bAddRec"
	Public Shared bAutoExit As String = "BOT.LubeSticker.bAutoExit"
	Public Shared bCalcVehUsage As String = "BOT.LubeSticker.bCalcVehUsage"
	Public Shared bCommunityIntervalLoaded As String = "BOT.LubeSticker.bCommunityIntervalLoaded"
	Public Shared bDateDontExceedPreset As String = "BOT.LubeSticker.bDateDontExceedPreset"
	Public Shared bDeleteOld As String = "BOT.LubeSticker.bDeleteOld"
	Public Shared bDymoUseImage As String = "BOT.LubeSticker.bDymoUseImage"
	''' <summary>
	''' This member has Lube in its name, but its key is BOT.LubeSticker.bIncludeLicense. That key
	''' differs from the MessageManager key of the same final segment only by its area.
	''' </summary>
	Public Shared bIncludeLubeLicense As String = "BOT.LubeSticker.bIncludeLicense"
	Public Shared bIncludeUnitNo As String = "BOT.LubeSticker.bIncludeUnitNo"
	''' <summary>
	''' There are seven day keys, one per weekday, listed alphabetically from Friday to Wednesday
	''' rather than in week order.
	''' </summary>
	Public Shared bOpenFriday As String = "BOT.LubeSticker.bOpenFriday"
	Public Shared bOpenMonday As String = "BOT.LubeSticker.bOpenMonday"
	Public Shared bOpenSaturday As String = "BOT.LubeSticker.bOpenSaturday"
	Public Shared bOpenSunday As String = "BOT.LubeSticker.bOpenSunday"
	Public Shared bOpenThursday As String = "BOT.LubeSticker.bOpenThursday"
	Public Shared bOpenTuesday As String = "BOT.LubeSticker.bOpenTuesday"
	Public Shared bOpenWednesday As String = "BOT.LubeSticker.bOpenWednesday"
	Public Shared bRoundOdom As String = "BOT.LubeSticker.bRoundOdom"
	Public Shared bZebraRotateLabel As String = "BOT.LubeSticker.bZebraRotateLabel"
	Public Shared DefaultCalendar As String = "BOT.LubeSticker.DefaultCalendar"
	Public Shared dScheduleTime As String = "BOT.LubeSticker.dScheduleTime"
	Public Shared iMaxAppoints As String = "BOT.LubeSticker.iMaxAppoints"
	Public Shared iMinutesBetween As String = "BOT.LubeSticker.iMinutesBetween"
	Public Shared MaxAppointmentsPerTimeSlot As String = "BOT.LubeSticker.MaxAppointmentsPerTimeSlot"
	''' <summary>
	''' There are four Brother line keys here, two Dymo line keys below and three Zebra line keys at
	''' the end of the block, each numbered from 1.
	''' </summary>
	Public Shared sBrotherLine1 As String = "BOT.LubeSticker.sBrotherLine1"
	Public Shared sBrotherLine2 As String = "BOT.LubeSticker.sBrotherLine2"
	Public Shared sBrotherLine3 As String = "BOT.LubeSticker.sBrotherLine3"
	Public Shared sBrotherLine4 As String = "BOT.LubeSticker.sBrotherLine4"
	Public Shared sDymoLine1 As String = "BOT.LubeSticker.sDymoLine1"
	Public Shared sDymoLine2 As String = "BOT.LubeSticker.sDymoLine2"
	Public Shared sLaborTime As String = "BOT.LubeSticker.sLaborTime"
	''' <summary>
	''' Three key families, sOilDays, sOilOdom and sOilType, each come with the suffixes 1, 2 and 3,
	''' giving nine keys in all.
	''' </summary>
	Public Shared sOilDays1 As String = "BOT.LubeSticker.sOilDays1"
	Public Shared sOilDays2 As String = "BOT.LubeSticker.sOilDays2"
	Public Shared sOilDays3 As String = "BOT.LubeSticker.sOilDays3"
	Public Shared sOilOdom1 As String = "BOT.LubeSticker.sOilOdom1"
	Public Shared sOilOdom2 As String = "BOT.LubeSticker.sOilOdom2"
	Public Shared sOilOdom3 As String = "BOT.LubeSticker.sOilOdom3"
	Public Shared sOilType1 As String = "BOT.LubeSticker.sOilType1"
	Public Shared sOilType2 As String = "BOT.LubeSticker.sOilType2"
	Public Shared sOilType3 As String = "BOT.LubeSticker.sOilType3"
	Public Shared sRecCategory As String = "BOT.LubeSticker.sRecCategory"
	Public Shared sRecText As String = "BOT.LubeSticker.sRecText"
	Public Shared StickerCount As String = "BOT.LubeSticker.StickerCount"
	Public Shared sUnitName As String = "BOT.LubeSticker.sUnitName"
	Public Shared sZebraLine1 As String = "BOT.LubeSticker.sZebraLine1"
	Public Shared sZebraLine2 As String = "BOT.LubeSticker.sZebraLine2"
	Public Shared sZebraLine3 As String = "BOT.LubeSticker.sZebraLine3"

	'LubeSticker- Settings higher than 1402
	Public Shared RestartPrintSpooler As String = "BOT.LubeSticker.RestartPrintSpooler"
	''' <summary>
	''' RoundOdometerValue is a separate key from bRoundOdom above. The two strings differ, so they
	''' address different entries.
	''' </summary>
	Public Shared RoundOdometerValue As String = "BOT.LubeSticker.RoundOdometerValue"

	'ReportProSettings - Settings higher than 1402
	Public Shared AdminPassword As String = "BOT.ReportPro.AdminPassword"
	''' <summary>
	''' The chk keys, like AdminPassword just above, use the ReportPro area.
	''' </summary>
	Public Shared chkEngine As String = "BOT.ReportPro.chkEngine"
	Public Shared chkFirstLine As String = "BOT.ReportPro.chkFirstLine"
	Public Shared chkHazmatLabel As String = "BOT.ReportPro.chkHazmatLabel"
	Public Shared chkHideHeaderLabels As String = "BOT.ReportPro.chkHideHeaderLabels"
	Public Shared chkHideTotals As String = "BOT.ReportPro.chkHideTotals"
	Public Shared chkJobTotalLabel As String = "BOT.ReportPro.chkJobTotalLabel"
	Public Shared chkLaborHours As String = "BOT.ReportPro.chkLaborHours"
	Public Shared chkRemoveNewLines As String = "BOT.ReportPro.chkRemoveNewLines"
	Public Shared chkShopSupLabel As String = "BOT.ReportPro.chkShopSupLabel"
	Public Shared chkTaxDetails As String = "BOT.ReportPro.chkTaxDetails"
	Public Shared chkWarranty As String = "BOT.ReportPro.chkWarranty"
	Public Shared IsLogoUploaded As String = "BOT.ReportPro.IsLogoUploaded"

	' kiosk settings
	Public Shared KioskCaseStyle As String = "BOT.Kiosk.CaseStyle"
	''' <summary>
	''' The member names carry a Kiosk prefix, but the key strings do not. The area segment, Kiosk,
	''' supplies it, giving, for example, BOT.Kiosk.IsSureTrackEnabled.
	''' </summary>
	Public Shared KioskDisclaimer As String = "BOT.Kiosk.Disclaimer"
	Public Shared KioskIsSureTrackEnabled As String = "BOT.Kiosk.IsSureTrackEnabled"
	Public Shared KioskSureTrackCount As String = "BOT.Kiosk.SureTrackCount"

	' KeytagProSettings
	Public Shared MPIAutoLabor As String = "BOT.Mobile.MPI.AutoLabor"
	''' <summary>
	''' The MPI keys add segments below the area: Mobile.MPI, then Rule or Theme for some. For
	''' example, MPIRuleRedNote maps to the five-segment key BOT.Mobile.MPI.Rule.RedNote.
	''' </summary>
	Public Shared MPIAutoLaborGroupTitle As String = "BOT.Mobile.MPI.AutoLaborGroupTitle"
	Public Shared MPIAutoSureTrack As String = "BOT.Mobile.MPI.AutoSureTrack"
	Public Shared MPIAutoSureTrackCount As String = "BOT.Mobile.MPI.AutoSureTrackCount"
	Public Shared MPIAutoSureTrackGroupTitle As String = "BOT.Mobile.MPI.AutoSureTrackGroupTitle"
	Public Shared MPIEmailTemplate As String = "BOT.Mobile.MPI.EmailTemplate"
	Public Shared MPIRuleGreenPictures As String = "BOT.Mobile.MPI.Rule.GreenPictures"
	Public Shared MPIRuleRedNote As String = "BOT.Mobile.MPI.Rule.RedNote"
	Public Shared MPIRuleRedPictures As String = "BOT.Mobile.MPI.Rule.RedPictures"
	''' <summary>
	''' The Rec in the member names MPIRuleRedRec and MPIRuleYellowRec becomes Recommendation in
	''' their keys.
	''' </summary>
	Public Shared MPIRuleRedRec As String = "BOT.Mobile.MPI.Rule.RedRecommendation"
	Public Shared MPIRulesEnabled As String = "BOT.Mobile.MPI.Rule.Enabled"
	Public Shared MPIRulesRequired As String = "BOT.Mobile.MPI.Rule.Required"
	Public Shared MPIRuleVehiclePicture As String = "BOT.Mobile.MPI.Rule.VehiclePicture"
	Public Shared MPIRuleYellowNote As String = "BOT.Mobile.MPI.Rule.YellowNote"
	Public Shared MPIRuleYellowPictures As String = "BOT.Mobile.MPI.Rule.YellowPictures"
	Public Shared MPIRuleYellowRec As String = "BOT.Mobile.MPI.Rule.YellowRecommendation"
	''' <summary>
	''' This key is in the ReportPro area, although it sits among the Mobile.MPI keys.
	''' </summary>
	Public Shared MPIStatsDate As String = "BOT.ReportPro.MPIStatsDate"
	Public Shared MPITextTemplate As String = "BOT.Mobile.MPI.TextTemplate"
	Public Shared MPIThemeName As String = "BOT.Mobile.MPI.Theme.Name"
	Public Shared MPIThemeSortOrder As String = "BOT.Mobile.MPI.Theme.SortOrder"
	Public Shared MPIBranding As String = "BOT.Mobile.MPI.Branding"
	'ReportProSettings
	Public Shared optAbbrevHdr As String = "BOT.ReportPro.optAbbrevHdr"
	''' <summary>
	''' These are three sets of three keys each: Accent2, Accent and AccentRec. Within each set the
	''' members are listed B, G, R, and each letter is a separate key.
	''' </summary>
	Public Shared optAccent2B As String = "BOT.ReportPro.optAccent2B"
	Public Shared optAccent2G As String = "BOT.ReportPro.optAccent2G"
	Public Shared optAccent2R As String = "BOT.ReportPro.optAccent2R"
	Public Shared optAccentB As String = "BOT.ReportPro.optAccentB"
	Public Shared optAccentG As String = "BOT.ReportPro.optAccentG"
	Public Shared optAccentR As String = "BOT.ReportPro.optAccentR"
	Public Shared optAccentRecB As String = "BOT.ReportPro.optAccentRecB"
	Public Shared optAccentRecG As String = "BOT.ReportPro.optAccentRecG"
	Public Shared optAccentRecR As String = "BOT.ReportPro.optAccentRecR"
	Public Shared optBalDueDisc As String = "BOT.ReportPro.optBalDueDisc"
	Public Shared optCouponDesc1 As String = "BOT.ReportPro.optCouponDesc1"
	Public Shared optCouponDesc2 As String = "BOT.ReportPro.optCouponDesc2"
	Public Shared optCouponDesc3 As String = "BOT.ReportPro.optCouponDesc3"
	Public Shared optCouponDisc As String = "BOT.ReportPro.optCouponDisc"
	Public Shared optCouponTitle1 As String = "BOT.ReportPro.optCouponTitle1"
	Public Shared optCouponTitle2 As String = "BOT.ReportPro.optCouponTitle2"
	Public Shared optCouponTitle3 As String = "BOT.ReportPro.optCouponTitle3"
	''' <summary>
	''' optFacebook and optShowFacebook below are distinct keys. The same pairing of opt&lt;Name&gt;
	''' and optShow&lt;Name&gt; occurs for LinkedIn, QrCode, SureCritic, Twitter, Website and
	''' YouTube.
	''' </summary>
	Public Shared optFacebook As String = "BOT.ReportPro.optFacebook"
	Public Shared optGroupJobs As String = "BOT.ReportPro.optGroupJobs"
	Public Shared optIncludeSpouse As String = "BOT.ReportPro.optIncludeSpouse"
	Public Shared optLinkedIn As String = "BOT.ReportPro.optLinkedIn"
	Public Shared optMarketingCatText As String = "BOT.ReportPro.optMarketingCatText"
	Public Shared optPaidStamp As String = "BOT.ReportPro.optPaidStamp"
	Public Shared optPrintDate As String = "BOT.ReportPro.optPrintDate"
	Public Shared optQrCode As String = "BOT.ReportPro.optQrCode"
	Public Shared optRecText As String = "BOT.ReportPro.optRecText"
	''' <summary>
	''' There are five AffLogo keys, numbered 1 to 5.
	''' </summary>
	Public Shared optShowAffLogo1 As String = "BOT.ReportPro.optShowAffLogo1"
	Public Shared optShowAffLogo2 As String = "BOT.ReportPro.optShowAffLogo2"
	Public Shared optShowAffLogo3 As String = "BOT.ReportPro.optShowAffLogo3"
	Public Shared optShowAffLogo4 As String = "BOT.ReportPro.optShowAffLogo4"
	Public Shared optShowAffLogo5 As String = "BOT.ReportPro.optShowAffLogo5"
	Public Shared optShowAllSoldRevDetails As String = "BOT.ReportPro.optShowAllSoldRevDetails"
	''' <summary>
	''' There are six optShowCC keys: two numbered, followed by four with letter suffixes.
	''' </summary>
	Public Shared optShowCC1 As String = "BOT.ReportPro.optShowCC1"
	Public Shared optShowCC2 As String = "BOT.ReportPro.optShowCC2"
	Public Shared optShowCCAe As String = "BOT.ReportPro.optShowCCAe"
	Public Shared optShowCCDis As String = "BOT.ReportPro.optShowCCDis"
	Public Shared optShowCCMc As String = "BOT.ReportPro.optShowCCMc"
	Public Shared optShowCCVisa As String = "BOT.ReportPro.optShowCCVisa"
	Public Shared optShowCoupons As String = "BOT.ReportPro.optShowCoupons"
	Public Shared optShowFacebook As String = "BOT.ReportPro.optShowFacebook"
	Public Shared optShowHatNo As String = "BOT.ReportPro.optShowHatNo"
	Public Shared optShowInspectDate As String = "BOT.ReportPro.optShowInspectDate"
	Public Shared optShowJobTotal As String = "BOT.ReportPro.optShowJobTotal"
	Public Shared optShowLaborParts As String = "BOT.ReportPro.optShowLaborParts"
	Public Shared optShowLinkedIn As String = "BOT.ReportPro.optShowLinkedIn"
	Public Shared optShowListPrice As String = "BOT.ReportPro.optShowListPrice"
	Public Shared optShowLogo As String = "BOT.ReportPro.optShowLogo"
	Public Shared optShowManufactureDate As String = "BOT.ReportPro.optShowManufactureDate"
	Public Shared optShowMarketingCat As String = "BOT.ReportPro.optShowMarketingCat"
	Public Shared optShowOriginalEstNum As String = "BOT.ReportPro.optShowOriginalEstNum"
	Public Shared optShowPartNum As String = "BOT.ReportPro.optShowPartNum"
	Public Shared optShowPartPrices As String = "BOT.ReportPro.optShowPartPrices"
	Public Shared optShowPastDueRecs As String = "BOT.ReportPro.optShowPastDueRecs"
	Public Shared optShowQRApp As String = "BOT.ReportPro.optShowQRApp"
	Public Shared optShowQrCode As String = "BOT.ReportPro.optShowQrCode"
	Public Shared optShowRcvTxtDisclaim As String = "BOT.ReportPro.optShowRcvTxtDisclaim"
	Public Shared optShowRecs As String = "BOT.ReportPro.optShowRecs"
	Public Shared optShowRefNo As String = "BOT.ReportPro.optShowRefNo"
	Public Shared optShowShopAddress As String = "BOT.ReportPro.optShowShopAddress"
	Public Shared optShowShopLicense1 As String = "BOT.ReportPro.optShowShopLicense1"
	Public Shared optShowShopLicense2 As String = "BOT.ReportPro.optShowShopLicense2"
	Public Shared optShowShopName As String = "BOT.ReportPro.optShowShopName"
	Public Shared optShowShopPhone As String = "BOT.ReportPro.optShowShopPhone"
	Public Shared optShowShopSlogan As String = "BOT.ReportPro.optShowShopSlogan"
	Public Shared optShowSoldRevs As String = "BOT.ReportPro.optShowSoldRevs"
	Public Shared optShowStateSpecificSections As String = "BOT.ReportPro.optShowStateSpecificSections"
	Public Shared optShowSublet As String = "BOT.ReportPro.optShowSublet"
	Public Shared optShowSureCritic As String = "BOT.ReportPro.optShowSureCritic"
	Public Shared optShowTechLicense As String = "BOT.ReportPro.optShowTechLicense"
	Public Shared optShowTechName As String = "BOT.ReportPro.optShowTechName"
	Public Shared optShowTimeInTimeOut As String = "BOT.ReportPro.optShowTimeInTimeOut"
	Public Shared optShowTimeWithDate As String = "BOT.ReportPro.optShowTimeWithDate"
	Public Shared optShowTwitter As String = "BOT.ReportPro.optShowTwitter"
	Public Shared optShowUnitNo As String = "BOT.ReportPro.optShowUnitNo"
	Public Shared optShowUnsoldRevPrices As String = "BOT.ReportPro.optShowUnsoldRevPrices"
	Public Shared optShowUnsoldRevs As String = "BOT.ReportPro.optShowUnsoldRevs"
	Public Shared optShowWaterMark As String = "BOT.ReportPro.optShowWaterMark"
	Public Shared optShowWebsite As String = "BOT.ReportPro.optShowWebsite"
	Public Shared optShowYouSaved As String = "BOT.ReportPro.optShowYouSaved"
	Public Shared optShowYouTube As String = "BOT.ReportPro.optShowYouTube"
	Public Shared optSoldRevsText As String = "BOT.ReportPro.optSoldRevsText"
	Public Shared optSureCritic As String = "BOT.ReportPro.optSureCritic"
	Public Shared optTwitter As String = "BOT.ReportPro.optTwitter"
	Public Shared optUnsoldRevsText As String = "BOT.ReportPro.optUnsoldRevsText"
	Public Shared optWatermarkText As String = "BOT.ReportPro.optWatermarkText"
	''' <summary>
	''' The Web keys are listed B, G, R, as in the Accent sets above.
	''' </summary>
	Public Shared optWebB As String = "BOT.ReportPro.optWebB"
	Public Shared optWebG As String = "BOT.ReportPro.optWebG"
	Public Shared optWebR As String = "BOT.ReportPro.optWebR"
	Public Shared optWebsite As String = "BOT.ReportPro.optWebsite"
	Public Shared optYouSavedText As String = "BOT.ReportPro.optYouSavedText"
	Public Shared optYouTube As String = "BOT.ReportPro.optYouTube"
	''' <summary>
	''' There are ten PasswordProtect keys through PasswordProtectMovePriceListImport, each a
	''' separate entry under ReportPro.
	''' </summary>
	Public Shared PasswordProtectInspectionManager As String = "BOT.ReportPro.PasswordProtectInspectionManager"
	Public Shared PasswordProtectReports As String = "BOT.ReportPro.PasswordProtectReports"
	Public Shared PasswordProtectWorkflowManager As String = "BOT.ReportPro.PasswordProtectWorkflowManager"
	Public Shared PasswordProtectCustomizeInvoice As String = "BOT.ReportPro.PasswordProtectCustomizeInvoice"
	Public Shared PasswordProtectCustomizeTech As String = "BOT.ReportPro.PasswordProtectCustomizeTech"
	Public Shared PasswordProtectCustomizeInspection As String = "BOT.ReportPro.PasswordProtectCustomizeInspection"
	Public Shared PasswordProtectCustomizeWelcomeStation As String = "BOT.ReportPro.PasswordProtectCustomizeWelcomeStation"
	Public Shared PasswordProtectCustomizeCustomCommission As String = "BOT.ReportPro.PasswordProtectCustomizeCustomCommission"
	Public Shared PasswordProtectMoveVehicleHistory As String = "BOT.ReportPro.PasswordProtectMoveVehicleHistory"
	Public Shared PasswordProtectMovePriceListImport As String = "BOT.ReportPro.PasswordProtectMovePriceListImport"
	Public Shared PriceImportMapping As String = "BOT.ReportPro.PriceImportMapping"

	'ProdemandSettings
	Public Shared ProDemandBrand As String = "BOT.General.ProdemandBrand"
	''' <summary>
	''' The member names spell ProDemand, while the keys spell Prodemand, and both live in the
	''' General area. UserName in the member name becomes Username in the key.
	''' </summary>
	Public Shared ProDemandPassword As String = "BOT.General.ProdemandPassword"
	Public Shared ProDemandUserName As String = "BOT.General.ProdemandUsername"

	''' <summary>
	''' These keys follow the ProdemandSettings heading but use the ReportPro area.
	''' </summary>
	Public Shared ShopCalendarSelectedTechs As String = "BOT.ReportPro.ShopCalendarSelectedTechs"
	Public Shared sNonsig As String = "BOT.ReportPro.sNonsig"
	Public Shared sQuickInvoice As String = "BOT.ReportPro.sQuickInvoice"
	Public Shared sQuickInvoice2 As String = "BOT.ReportPro.sQuickInvoice2"
	Public Shared sQuickTechWS As String = "BOT.ReportPro.sQuickTechWS"
	Public Shared sQuickTechWS2 As String = "BOT.ReportPro.sQuickTechWS2"
	Public Shared DallalixCommissionThreshhold As String = "BOT.ReportPro.DallalixCommissionThreshhold"
	Public Shared txtWatermarkImage As String = "BOT.ReportPro.txtWatermarkImage"
	'BayIQ Configuration
	Public Shared BayIQPassword As String = "BOT.General.BayIQPassword"
	''' <summary>
	''' The BayIQ keys use the General area, with no BayIQ area segment.
	''' </summary>
	Public Shared BayIQUsername As String = "BOT.General.BayIQUsername"
	Public Shared BayIQStoreID As String = "BOT.General.BayIQStoreID"
'HighTech Color Settings
	Public Shared LaborTextR As String = "BOT.ReportPro.LaborTextR"
	''' <summary>
	''' This block has four groups, Labor, Parts, Sublet and Note, of six keys each: Text R, G, B,
	''' then Bg R, G, B. That makes twenty-four keys.
	''' </summary>
	Public Shared LaborTextG As String = "BOT.ReportPro.LaborTextG"
	Public Shared LaborTextB As String = "BOT.ReportPro.LaborTextB"
	Public Shared LaborBgR As String = "BOT.ReportPro.LaborBgR"
	Public Shared LaborBgG As String = "BOT.ReportPro.LaborBgG"
	Public Shared LaborBgB As String = "BOT.ReportPro.LaborBgB"

	Public Shared PartsTextR As String = "BOT.ReportPro.PartsTextR"
	Public Shared PartsTextG As String = "BOT.ReportPro.PartsTextG"
	Public Shared PartsTextB As String = "BOT.ReportPro.PartsTextB"
	Public Shared PartsBgR As String = "BOT.ReportPro.PartsBgR"
	Public Shared PartsBgG As String = "BOT.ReportPro.PartsBgG"
	Public Shared PartsBgB As String = "BOT.ReportPro.PartsBgB"

	Public Shared SubletTextR As String = "BOT.ReportPro.SubletTextR"
	Public Shared SubletTextG As String = "BOT.ReportPro.SubletTextG"
	Public Shared SubletTextB As String = "BOT.ReportPro.SubletTextB"
	Public Shared SubletBgR As String = "BOT.ReportPro.SubletBgR"
	Public Shared SubletBgG As String = "BOT.ReportPro.SubletBgG"
	Public Shared SubletBgB As String = "BOT.ReportPro.SubletBgB"

	Public Shared NoteTextR As String = "BOT.ReportPro.NoteTextR"
	Public Shared NoteTextG As String = "BOT.ReportPro.NoteTextG"
	Public Shared NoteTextB As String = "BOT.ReportPro.NoteTextB"
	Public Shared NoteBgR As String = "BOT.ReportPro.NoteBgR"
	Public Shared NoteBgG As String = "BOT.ReportPro.NoteBgG"
	Public Shared NoteBgB As String = "BOT.ReportPro.NoteBgB"
'TechWS
	Public Shared TWAbbrevCustomer As String = "BOT.ReportPro.TWAbbrevCustomer"
	''' <summary>
	''' The TW keys use the ReportPro area, not an area of their own.
	''' </summary>
	Public Shared TWDispTechs As String = "BOT.ReportPro.TWDispTechs"
	Public Shared TWTechPayHrs As String = "BOT.ReportPro.TWTechPayHrs"
	Public Shared TWDispTechHrs As String = "BOT.ReportPro.TWDispTechHrs"
	Public Shared TWDispTechsVehHist As String = "BOT.ReportPro.TWDispTechsVehHist"
	Public Shared TWReducedHeader As String = "BOT.ReportPro.TWReducedHeader"
	''' <summary>
	''' The Recommend and VehicleMemo groups follow the same six-key Text and Bg shape as the four
	''' groups above.
	''' </summary>
	Public Shared RecommendTextR As String = "BOT.ReportPro.RecommendTextR"
	Public Shared RecommendTextG As String = "BOT.ReportPro.RecommendTextG"
	Public Shared RecommendTextB As String = "BOT.ReportPro.RecommendTextB"
	Public Shared RecommendBgR As String = "BOT.ReportPro.RecommendBgR"
	Public Shared RecommendBgG As String = "BOT.ReportPro.RecommendBgG"
	Public Shared RecommendBgB As String = "BOT.ReportPro.RecommendBgB"

	Public Shared VehicleMemoTextR As String = "BOT.ReportPro.VehicleMemoTextR"
	Public Shared VehicleMemoTextG As String = "BOT.ReportPro.VehicleMemoTextG"
	Public Shared VehicleMemoTextB As String = "BOT.ReportPro.VehicleMemoTextB"
	Public Shared VehicleMemoBgR As String = "BOT.ReportPro.VehicleMemoBgR"
	Public Shared VehicleMemoBgG As String = "BOT.ReportPro.VehicleMemoBgG"
	Public Shared VehicleMemoBgB As String = "BOT.ReportPro.VehicleMemoBgB"
	''' <summary>
	''' TWDispWorkPerf and TWDispCauseCorrect come after the colour groups but belong with the TW
	''' keys by name. Their area is ReportPro too.
	''' </summary>
	Public Shared TWDispWorkPerf As String = "BOT.ReportPro.TWDispWorkPerf"
	Public Shared TWDispCauseCorrect As String = "BOT.ReportPro.TWDispCauseCorrect"
	'Print Repair Order
	Public Shared HideCustPhoneNumber As String = "BOT.ReportPro.HideCustPhoneNumber"
	''' <summary>
	''' The two Print Repair Order keys and the six Print Previous Estimate keys below also use the
	''' ReportPro area.
	''' </summary>
	Public Shared DisplayPromiseDate As String = "BOT.ReportPro.DisplayPromiseDate"
	'Print Previous Estimate
	Public Shared YearsAmount As String = "BOT.ReportPro.YearsAmount"
	Public Shared GroupDate As String = "BOT.ReportPro.GroupDate"
	Public Shared GroupCategory As String = "BOT.ReportPro.GroupCategory"
	Public Shared LaborOnly As String = "BOT.ReportPro.LaborOnly"
	Public Shared MostRecent As String = "BOT.ReportPro.MostRecent"
	Public Shared NotPerformed As String = "BOT.ReportPro.NotPerformed"
	'Mobile IP
	Public Shared ReportProComputer As String = "BOT.Mobile.ReportProComputer"
	''' <summary>
	''' These computer keys use the Mobile area. The MessageManager computer key near the top lives
	''' under BOT.MessageManager.General instead.
	''' </summary>
	Public Shared LubeStickerComputer As String = "BOT.Mobile.LubeStickerComputer"
	Public Shared KeyTagComputer As String = "BOT.Mobile.KeyTagComputer"
	Public Shared IsPublicIP As String = "BOT.Mobile.IsPublicIP"
	'InspectionReportSettings
	Public Shared InspectionDisclaimer As String = "BOT.Report.InspectionDisclaimer"
	''' <summary>
	''' These inspection keys use the Report area, which is a different segment from ReportPro. So
	''' InspectionDisclaimer maps to BOT.Report.InspectionDisclaimer.
	''' </summary>
	Public Shared InspectionInterval1 As String = "BOT.Report.InspectionInterval1"
	Public Shared InspectionInterval2 As String = "BOT.Report.InspectionInterval2"
	''' <summary>
	''' There are six colour sets of R, G and B keys: Never, Recent, Soon, Past, NoCat and Report.
	''' That makes eighteen keys, plus the disclaimer and two interval keys, for twenty-one in the
	''' Report area.
	''' </summary>
	Public Shared InspectionNeverColorR As String = "BOT.Report.InspectionNeverColorR"
	Public Shared InspectionNeverColorG As String = "BOT.Report.InspectionNeverColorG"
	Public Shared InspectionNeverColorB As String = "BOT.Report.InspectionNeverColorB"
	Public Shared InspectionRecentColorR As String = "BOT.Report.InspectionRecentColorR"
	Public Shared InspectionRecentColorG As String = "BOT.Report.InspectionRecentColorG"
	Public Shared InspectionRecentColorB As String = "BOT.Report.InspectionRecentColorB"
	Public Shared InspectionSoonColorR As String = "BOT.Report.InspectionSoonColorR"
	Public Shared InspectionSoonColorG As String = "BOT.Report.InspectionSoonColorG"
	Public Shared InspectionSoonColorB As String = "BOT.Report.InspectionSoonColorB"
	Public Shared InspectionPastColorR As String = "BOT.Report.InspectionPastColorR"
	Public Shared InspectionPastColorG As String = "BOT.Report.InspectionPastColorG"
	Public Shared InspectionPastColorB As String = "BOT.Report.InspectionPastColorB"
	Public Shared InspectionNoCatColorR As String = "BOT.Report.InspectionNoCatColorR"
	Public Shared InspectionNoCatColorG As String = "BOT.Report.InspectionNoCatColorG"
	Public Shared InspectionNoCatColorB As String = "BOT.Report.InspectionNoCatColorB"
	''' <summary>
	''' The InspectionReportColor set repeats the word Report from its area in the key name itself.
	''' </summary>
	Public Shared InspectionReportColorR As String = "BOT.Report.InspectionReportColorR"
	Public Shared InspectionReportColorG As String = "BOT.Report.InspectionReportColorG"
	Public Shared InspectionReportColorB As String = "BOT.Report.InspectionReportColorB"

	' Software Tools
	Public Shared QuickChargePaymentProcessor As String = "BOT.QuickCharge.PaymentProcessor"

End Class
