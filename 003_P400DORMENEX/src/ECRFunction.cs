namespace P400DORMENEX
{
    /// <summary>
    /// Command codes under the names that ECRLib uses. Each takes its value from its fnName twin,
    /// so the two stay one set of codes. QRCode and VATMobile have no fnName code and go out as
    /// 0x25 and 0x26, as in the other libraries.
    /// </summary>
    enum ECRFunction : byte
    {
        EDC_FUNC_SALE = (byte)fnName.Sale,
        EDC_FUNC_UMONEY = (byte)fnName.UMoney,
        EDC_FUNC_UMONSETTLE = (byte)fnName.UMoneySettle,
        EDC_FUNC_DEPOSIT = (byte)fnName.Deposit,
        EDC_FUNC_IDCARD = (byte)fnName.IDCard,
        EDC_FUNC_CASHADV = (byte)fnName.Cash,
        EDC_FUNC_REFUND = (byte)fnName.Refund,
        EDC_FUNC_CASHBACK = (byte)fnName.CashBack,
        EDC_FUNC_VOID = (byte)fnName.Void,
        EDC_FUNC_PREAUTH = (byte)fnName.PreAuthorization,
        EDC_FUNC_AUTHCOMP = (byte)fnName.Completion,
        EDC_FUNC_SETTLE = (byte)fnName.Settlement,
        EDC_FUNC_BALANCE = (byte)fnName.BalanceInquiry,
        EDC_FUNC_LOGON = (byte)fnName.Logon,
        EDC_FUNC_EWKDOWNLOAD = (byte)fnName.EwkDownload,
        EDC_FUNC_KEYDOWNLOAD = (byte)fnName.KeyDownload,
        EDC_FUNC_HSMDOWNLOAD = (byte)fnName.HSMDownload,
        EDC_FUNC_CARDACQUISITION = (byte)fnName.CardAcquisition,
        EDC_FUNC_LASTTRANSACTION = (byte)fnName.LastTransaction,
        EDC_FUNC_ABORT = (byte)fnName.Abort,
        EDC_FUNC_BATCHTOTAL = (byte)fnName.BatchTotal,
        EDC_FUNC_QRCODE = 0x25,
        EDC_FUNC_TAXITO = 0x26,
        COMM_ISO8583 = (byte)fnName.Iso8583,
        COMM_PAYMENT = (byte)fnName.Payment,
        COMM_PINGPONG = (byte)fnName.Ping,
    }
}
