using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// AustraliaPostBarcodeType
    /// </summary>
    [Serializable()]
    public enum AustraliaPostBarcodeType
    {
        /// <summary>
        /// None
        /// </summary>
        None = 0,
        /// <summary>
        /// Standard
        /// </summary>
        Standard = 11,
        /// <summary>
        /// ReplyPaid
        /// </summary>
        ReplyPaid = 45,
        /// <summary>
        /// Customer2
        /// </summary>
        Customer2 = 59,
        /// <summary>
        /// Customer3
        /// </summary>
        Customer3 = 62,
        /// <summary>
        /// Routing
        /// </summary>
        Routing = 87,
        /// <summary>
        /// Redirection
        /// </summary>
        Redirection = 92,
    }

    /// <summary>
    /// BarcodeCodeLocation
    /// </summary>
    [Serializable()]
    public enum BarcodeCodeLocation
    {
        /// <summary>
        /// Above
        /// </summary>
        Above = 0,
        /// <summary>
        /// Below
        /// </summary>
        Below = 1,
        /// <summary>
        /// None
        /// </summary>
        None = 2,
    }

    /// <summary>
    /// BarcodeType
    /// </summary>
    [Serializable()]
    public enum BarcodeType : long
    {
        /// <summary>
        /// None
        /// </summary>
        None = -1,
        /// <summary>
        /// Codabar
        /// </summary>
        Codabar = 0,
        /// <summary>
        /// Code11
        /// </summary>
        Code11 = 1,
        /// <summary>
        /// Code128
        /// </summary>
        Code128 = 22,
        /// <summary>
        /// Code39Extended
        /// </summary>
        Code39Extended = 3,
        /// <summary>
        /// Code93Extended
        /// </summary>
        Code93Extended = 4,
        /// <summary>
        /// DataMatrix
        /// </summary>
        DataMatrix = 10,
        /// <summary>
        /// EAN13
        /// </summary>
        EAN13 = 12,
        /// <summary>
        /// EAN8
        /// </summary>
        EAN8 = 13,
        /// <summary>
        /// Interleaved2of5
        /// </summary>
        Interleaved2of5 = 5,
        /// <summary>
        /// ITF14
        /// </summary>
        ITF14 = 14,
        /// <summary>
        /// Pdf417
        /// </summary>
        Pdf417 = 15,
        /// <summary>
        /// Planet
        /// </summary>
        Planet = 16,
        /// <summary>
        /// Postnet
        /// </summary>
        Postnet = 17,
        /// <summary>
        /// QR
        /// </summary>
        QR = 18,
        /// <summary>
        /// UPCA
        /// </summary>
        UPCA = 19,
        /// <summary>
        /// UPCE
        /// </summary>
        UPCE = 20,
        /// <summary>
        /// Code39Standard
        /// </summary>
        Code39Standard = 6,
        /// <summary>
        /// Code93Standard
        /// </summary>
        Code93Standard = 7,
        /// <summary>
        /// MSI
        /// </summary>
        MSI = 8,
        /// <summary>
        /// Standard2of5
        /// </summary>
        Standard2of5 = 9,
        /// <summary>
        /// Aztec
        /// </summary>
        Aztec = 23,
        /// <summary>
        /// EAN14
        /// </summary>
        EAN14 = 26,
        /// <summary>
        /// SSCC18
        /// </summary>
        SSCC18 = 42,
        /// <summary>
        /// MacroPdf417
        /// </summary>
        MacroPdf417 = 24,
        /// <summary>
        /// OneCode
        /// </summary>
        OneCode = 28,
        /// <summary>
        /// AustraliaPost
        /// </summary>
        AustraliaPost = 29,
        /// <summary>
        /// Matrix2of5
        /// </summary>
        Matrix2of5 = 31,
        /// <summary>
        /// DeutschePostIdentcode
        /// </summary>
        DeutschePostIdentcode = 32,
        /// <summary>
        /// PZN
        /// </summary>
        PZN = 33,
        /// <summary>
        /// ItalianPost25
        /// </summary>
        ItalianPost25 = 34,
        /// <summary>
        /// IATA2of5
        /// </summary>
        IATA2of5 = 35,
        /// <summary>
        /// RM4SCC
        /// </summary>
        RM4SCC = 30,
        /// <summary>
        /// VIN
        /// </summary>
        VIN = 36,
        /// <summary>
        /// OPC
        /// </summary>
        OPC = 38,
        /// <summary>
        /// DeutschePostLeitcode
        /// </summary>
        DeutschePostLeitcode = 37,
        /// <summary>
        /// ITF6
        /// </summary>
        ITF6 = 39,
    }
}
