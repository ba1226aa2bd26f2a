/*
 * Central list of the column-name strings that the record classes use to index DataRow objects, so
 * CustomerInfo, CustomerMapping and EventRecord look up the same names. Every member is a public
 * static string, the constructor does nothing, and an instance carries no state. Names are grouped
 * by prefix, and the same text can appear under several prefixes, such as UserName under CN_,
 * CLR_, ST_ and EV_, so a lookup depends only on the string. Because these are mutable static
 * fields rather than constants, assigning one anywhere changes the column every reader uses from
 * then on.
 */
namespace SharedLibrary
{
    public class DatabaseDefinitions
    {
        /// <summary>
        /// Instances add nothing; the members are reached through the class name.
        /// </summary>
        public DatabaseDefinitions()
        {
        }

        /// <summary>
        /// Customer columns. CustomerInfo's row constructor reads every CN_ name through CN_UserIP,
        /// CustomerMapping reads CN_UserName, and EventRecord reads CN_CustomerGroup. Renaming a
        /// string here renames the column all three look up; a row lacking a text column such as
        /// Email makes CustomerInfo throw, while a missing CreatedDate or IsActive column only
        /// leaves that field at its default.
        /// </summary>
        public static string CN_UserName = "UserName";
        public static string CN_Password = "Password";
        public static string CN_FirstName = "FirstName";
        public static string CN_LastName = "LastName";
        public static string CN_Address = "Address";
        public static string CN_City = "City";
        public static string CN_State = "State";
        public static string CN_Zip = "Zip";
        public static string CN_Country = "Country";
        public static string CN_Phone = "Phone";
        public static string CN_Email = "Email";
        /// <summary>
        /// These date, flag and enum columns are read through casts or parses inside try blocks, so
        /// their stored values must fit CustomerInfo's conversions: DateTime values for dates, True
        /// or False text for flags, and member names or numbers for enums.
        /// </summary>
        public static string CN_CreatedDate = "CreatedDate";
        public static string CN_InactiveDate = "InactiveDate";
        public static string CN_IsActive = "IsActive";
        public static string CN_IsFirstTime = "IsFirstTime";
        public static string CN_IsValidEmail = "IsValidEmail";
        public static string CN_IsBetaTester = "IsBetaTester";
        public static string CN_Role = "Role";
        public static string CN_CustomerGroup = "CustomerGroup";
        public static string CN_Backend = "Backend";
        public static string CN_SubscriptionType = "SubscriptionType";
        public static string CN_SubscriptionExpDate = "SubscriptionExpDate";
        public static string CN_SubscriptionCategory = "SubscriptionCategory";
        public static string CN_ChargeGateway = "ChargeGateway";
        public static string CN_ChargeType = "ChargeType";
        public static string CN_ChargeMethod = "ChargeMethod";
        public static string CN_ChargeID = "ChargeID";
        public static string CN_IsChargeFailure = "IsChargeFailure";
        public static string CN_ChargeGraceExpDate = "ChargeGraceExpDate";
        public static string CN_PIN = "PIN";
        public static string CN_TraderID = "TraderID";
        public static string CN_Account = "Account";
        public static string CN_SalesCode = "SalesCode";
        public static string CN_BillingCode = "BillingCode";
        public static string CN_Notes = "Notes";
        public static string CN_FCM = "FCM";
        /// <summary>
        /// The four timestamp columns are read behind an empty-text check, so a null value is
        /// skipped rather than cast; the column itself must still exist.
        /// </summary>
        public static string CN_LastLoginTimeStamp = "LastLoginTimeStamp";
        public static string CN_PriceAPITimeStamp = "PriceAPITimeStamp";
        public static string CN_ThirdPartyPriceAPITimeStamp = "ThirdPartyPriceAPITimeStamp";
        public static string CN_TradingAPITimeStamp = "TradingAPITimeStamp";
        public static string CN_PriceAPI = "PriceAPI";
        public static string CN_ThirdPartyPriceAPI = "ThirdPartyPriceAPI";
        public static string CN_TradingAPI = "TradingAPI";
        public static string CN_UserIP = "UserIP";

        /// <summary>
        /// CNDoc_ names describe document entries; CNDoc_DocumentName holds the text DocumentChild,
        /// so code using it indexes a column of that name.
        /// </summary>
        public static string CNDoc_DocumentGroup = "DocumentGroup";
        public static string CNDoc_DocumentParent = "DocumentParent";
        public static string CNDoc_DocumentName = "DocumentChild";
        public static string CNDoc_DocumentLink = "DocumentLink";
        public static string CNDoc_Heading = "Heading";
        public static string CNDoc_PublishDate = "PublishDate";
        public static string CNDoc_IndexNumber = "IndexNumber";
        public static string CNDoc_DocumentLevel = "DocumentLevel";

        /// <summary>
        /// CNPerm_ names cover permission items with prices, date ranges and flags; the StartDate
        /// and EndDate text also appears under EV_, so both groups point at identically named
        /// columns.
        /// </summary>
        public static string CNPerm_PermissionType = "PermissionType";
        public static string CNPerm_StartDate = "StartDate";
        public static string CNPerm_EndDate = "EndDate";
        public static string CNPerm_PriceOverride = "PriceOverride";
        public static string CNPerm_PermissionName = "PermissionName";
        public static string CNPerm_Price = "Price";
        public static string CNPerm_ItemStartDate = "ItemStartDate";
        public static string CNPerm_ItemEndDate = "ItemEndDate";
        public static string CNPerm_IsSelectable = "IsSelectable";
        public static string CNPerm_IsAddOn = "IsAddOn";
        public static string CNPerm_IsExchange = "IsExchange";
        public static string CNPerm_PromoCode = "PromoCode";
        public static string CNPerm_DisplayIndex = "DisplayIndex";

        /// <summary>
        /// CNNote_IsActive has the same text as CN_IsActive, and CNNote_Unique the same as
        /// ST_Unique.
        /// </summary>
        public static string CNNote_NotificationType = "NotificationType";
        public static string CNNote_NotificationDate = "NotificationDate";
        public static string CNNote_NotificationDateCharge = "NotificationDateCharge";
        public static string CNNote_NotificationDateTrial = "NotificationDateTrial";
        public static string CNNote_Message = "Message";
        public static string CNNote_Unique = "Unique";
        public static string CNNote_IsActive = "IsActive";

        /// <summary>
        /// CNCG_ groups confirmation and support column names.
        /// </summary>
        public static string CNCG_CancelConfirmation = "CancelConfirmation";
        public static string CNCG_RegisterConfirmation = "RegisterConfirmation";
        public static string CNCG_PurchaseConfirmation = "PurchaseConfirmation";
        public static string CNCG_ActivationConfirmation = "ActivationConfirmation";
        public static string CNCG_SupportEmail = "SupportEmail";
        public static string CNCG_SupportPhone = "SupportPhone";

        /// <summary>
        /// CNSC_SalesCode repeats the text of CN_SalesCode.
        /// </summary>
        public static string CNSC_SalesCode = "SalesCode";

        /// <summary>
        /// CNA_ names describe a dated text entry and who made it.
        /// </summary>
        public static string CNA_EntryDate = "EntryDate";
        public static string CNA_EntryString = "EntryString";
        public static string CNA_EntryBy = "EntryBy";

        /// <summary>
        /// The CLR_ group reuses the customer column text for UserName through CreatedDate,
        /// CustomerGroup and the three charge columns, and adds class, referral, third-party code
        /// and amount columns.
        /// </summary>
        public static string CLR_UserName = "UserName";
        public static string CLR_Password = "Password";
        public static string CLR_FirstName = "FirstName";
        public static string CLR_LastName = "LastName";
        public static string CLR_Address = "Address";
        public static string CLR_City = "City";
        public static string CLR_State = "State";
        public static string CLR_Zip = "Zip";
        public static string CLR_Country = "Country";
        public static string CLR_Phone = "Phone";
        public static string CLR_Email = "Email";
        public static string CLR_CreatedDate = "CreatedDate";
        public static string CLR_ClassName = "ClassName";
        public static string CLR_ClassStartDate = "ClassStartDate";
        public static string CLR_ClassExpirationDate = "ClassExpirationDate";
        public static string CLR_CustomerGroup = "CustomerGroup";
        public static string CLR_ThirdPartyCode = "ThirdPartyCode";
        public static string CLR_ReferredBy = "ReferredBy";
        public static string CLR_ChargeGateway = "ChargeGateway";
        public static string CLR_ChargeType = "ChargeType";
        public static string CLR_ChargeMethod = "ChargeMethod";
        public static string CLR_Amount = "Amount";

        /// <summary>
        /// MC_ names pair exchange and product with a trade date, four R and four S high/low pairs
        /// and a commentary column.
        /// </summary>
        public static string MC_ExchangeName = "ExchangeName";
        public static string MC_ProductName = "ProductName";
        public static string MC_TradeDate = "TradeDate";
        public static string MC_R1High = "R1High";
        public static string MC_R1Low = "R1Low";
        public static string MC_R2High = "R2High";
        public static string MC_R2Low = "R2Low";
        public static string MC_R3High = "R3High";
        public static string MC_R3Low = "R3Low";
        public static string MC_R4High = "R4High";
        public static string MC_R4Low = "R4Low";
        public static string MC_S1High = "S1High";
        public static string MC_S1Low = "S1Low";
        public static string MC_S2High = "S2High";
        public static string MC_S2Low = "S2Low";
        public static string MC_S3High = "S3High";
        public static string MC_S3Low = "S3Low";
        public static string MC_S4High = "S4High";
        public static string MC_S4Low = "S4Low";
        public static string MC_Commentary = "Commentary";

        /// <summary>
        /// ST_ names describe order records. Prices appear both as values and in a Ticks form,
        /// alongside fill counts, timing, running position and profit totals, and the product's
        /// point and tick sizing.
        /// </summary>
        public static string ST_Unique = "Unique";
        public static string ST_UserName = "UserName";
        public static string ST_AccountName = "AccountName";
        public static string ST_OrderID = "OrderID";
        public static string ST_ExchangeName = "ExchangeName";
        public static string ST_ProductName = "ProductName";
        public static string ST_ProductExpiration = "ProductExpiration";
        public static string ST_TradeType = "TradeType";
        public static string ST_OrderType = "OrderType";
        public static string ST_OrderState = "OrderState";
        public static string ST_Price = "Price";
        public static string ST_PriceTicks = "PriceTicks";
        public static string ST_StopPrice = "StopPrice";
        public static string ST_StopPriceTicks = "StopPriceTicks";
        public static string ST_FillPrice = "FillPrice";
        public static string ST_FillPriceTicks = "FillPriceTicks";
        public static string ST_Lots = "Lots";
        public static string ST_NFilled = "NFilled";
        public static string ST_LastFilledQuantity = "LastFilledQuantity";
        public static string ST_AveragePrice = "AveragePrice";
        public static string ST_TimeReceived = "TimeReceived";
        public static string ST_TimeFilled = "TimeFilled";
        public static string ST_NetPos = "NetPos";
        public static string ST_Buys = "Buys";
        public static string ST_Sells = "Sells";
        public static string ST_NetProfit = "NetProfit";
        public static string ST_CumBuys = "CumBuys";
        public static string ST_CumSells = "CumSells";
        public static string ST_CumNetProfit = "CumNetProfit";
        /// <summary>
        /// These five sizing names share their text with the PDEF_ group below, so both read
        /// identically named columns.
        /// </summary>
        public static string ST_PointSize = "PointSize";
        public static string ST_TickSize = "TickSize";
        public static string ST_TicksPerPoint = "TicksPerPoint";
        public static string ST_TickMultiplier = "TickMultiplier";
        public static string ST_DecimalPlaces = "DecimalPlaces";

        /// <summary>
        /// B_ExchnageName holds the text ExchangeName, the same column name as MC_ExchangeName and
        /// ST_ExchangeName; the group describes price bars by start time, high, low, open, close
        /// and volume.
        /// </summary>
        public static string B_ExchnageName = "ExchangeName";
        public static string B_ProductName = "ProductName";
        public static string B_BarStartTime = "BarStartTime";
        public static string B_BarHigh = "BarHigh";
        public static string B_BarLow = "BarLow";
        public static string B_BarOpen = "BarOpen";
        public static string B_BarClose = "BarClose";
        public static string B_BarVolume = "BarVolume";

        /// <summary>
        /// EventRecord's row constructor reads EV_EventType, EV_EventName, EV_AccountName, the two
        /// dates and the nine numeric limit and fee names, and takes its customer group from
        /// CN_CustomerGroup instead of an EV_ name.
        /// </summary>
        public static string EV_EventType = "EventType";
        public static string EV_EventName = "EventName";
        public static string EV_UserName = "UserName";
        public static string EV_AccountName = "AccountName";
        public static string EV_StartDate = "StartDate";
        public static string EV_EndDate = "EndDate";
        /// <summary>
        /// EventRecord unboxes these columns directly, so the balance, rate, drawdown, loss,
        /// balance-limit and fee columns must hold double values and the three size columns int
        /// values, or the record is flagged bad.
        /// </summary>
        public static string EV_StartingBalance = "StartingBalance";
        public static string EV_CommissionRate = "CommissionRate";
        public static string EV_MaxLotSize = "MaxLotSize";
        public static string EV_MaxPositionSize = "MaxPositionSize";
        public static string EV_MaxOvernightPositionSize = "MaxOvernightPositionSize";
        public static string EV_MaxDrawDown = "MaxDrawDown";
        public static string EV_MaxDailyLossLimit = "MaxDailyLossLimit";
        public static string EV_AccountBalanceLimit = "AccountBalanceLimit";
        public static string EV_EventFee = "EventFee";
        public static string EV_FirstName = "FirstName";
        public static string EV_LastName = "LastName";

        /// <summary>
        /// PDEF_ names describe a product: its sizing, display format and three pairs of session
        /// open and close times.
        /// </summary>
        public static string PDEF_PointSize = "PointSize";
        public static string PDEF_TickSize = "TickSize";
        public static string PDEF_TicksPerPoint = "TicksPerPoint";
        public static string PDEF_TickMultiplier = "TickMultiplier";
        public static string PDEF_DecimalPlaces = "DecimalPlaces";
        public static string PDEF_WeekSessionOpen = "WeekSessionOpen";
        public static string PDEF_WeekSessionClose = "WeekSessionClose";
        public static string PDEF_SessionOpen = "SessionOpen";
        public static string PDEF_SessionClose = "SessionClose";
        public static string PDEF_DaySessionOpen = "DaySessionOpen";
        public static string PDEF_DaySessionClose = "DaySessionClose";
        public static string PDEF_ExchangeName = "ExchangeName";
        public static string PDEF_ProductName = "ProductName";
        public static string PDEF_Description = "Description";
        public static string PDEF_PriceDisplayFormat = "PriceDisplayFormat";

        /// <summary>
        /// SM_ names list server and port column pairs. The plain, BW and FX sets each repeat the
        /// pattern, and DataServer2 with DataPort2 adds a second data pair.
        /// </summary>
        public static string SM_Backend = "Backend";
        public static string SM_BackendType = "BackendType";
        public static string SM_WebServer = "WebServer";
        public static string SM_WebPort = "WebPort";
        public static string SM_PriceServer = "PriceServer";
        public static string SM_PricePort = "PricePort";
        public static string SM_TradeServer = "TradeServer";
        public static string SM_TradePort = "TradePort";
        public static string SM_DataServer = "DataServer";
        public static string SM_DataPort = "DataPort";
        public static string SM_DataServer2 = "DataServer2";
        public static string SM_DataPort2 = "DataPort2";
        public static string SM_PriceServerBW = "PriceServerBW";
        public static string SM_PricePortBW = "PricePortBW";
        public static string SM_TradeServerBW = "TradeServerBW";
        public static string SM_TradePortBW = "TradePortBW";
        public static string SM_WebServerFX = "WebServerFX";
        public static string SM_WebPortFX = "WebPortFX";
        public static string SM_PriceServerFX = "PriceServerFX";
        public static string SM_PricePortFX = "PricePortFX";
        public static string SM_TradeServerFX = "TradeServerFX";
        public static string SM_TradePortFX = "TradePortFX";
        public static string SM_DataServerFX = "DataServerFX";
        public static string SM_DataPortFX = "DataPortFX";

        /// <summary>
        /// CMAP_ names are read by CustomerMapping together with CN_UserName.
        /// </summary>
        public static string CMAP_ExecUserName = "ExecUserName";
        public static string CMAP_ExecAccountName = "ExecAccountName";
    }
}
