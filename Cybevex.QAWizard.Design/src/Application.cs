using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// ActionResultType
    /// </summary>
    [Serializable()]
    public enum ActionResultType
    {
        /// <summary>
        /// Success
        /// </summary>
        Success = 1,
        /// <summary>
        /// Fail
        /// </summary>
        Fail = -1,
        /// <summary>
        /// NotRun
        /// </summary>
        NotRun = 0,
        /// <summary>
        /// Warning: ran, with something to report short of failing
        /// </summary>
        Warning = 2
    }

    /// <summary>
    /// ChartBorderlineDashStyle
    /// </summary>
    [Serializable()]
    public enum ChartBorderlineDashStyle
    {
        /// <summary>
        /// Dash
        /// </summary>
        Dash = 1,
        /// <summary>
        /// Dot
        /// </summary>
        Dot = 4,
        /// <summary>
        /// NotSet
        /// </summary>
        NotSet = 0,
        /// <summary>
        /// Solid
        /// </summary>
        Solid = 5,
    }

    /// <summary>
    /// ChartColourPalette
    /// </summary>
    [Serializable()]
    public enum ChartColourPalette
    {
        /// <summary>
        /// None
        /// </summary>
        None = 0,
        /// <summary>
        /// Default
        /// </summary>
        Default = 5,
        /// <summary>
        /// Berry
        /// </summary>
        Berry = 8,
        /// <summary>
        /// BrightPastel
        /// </summary>
        BrightPastel = 1,
        /// <summary>
        /// Chocolate
        /// </summary>
        Chocolate = 9,
        /// <summary>
        /// EarthTones
        /// </summary>
        EarthTones = 6,
        /// <summary>
        /// Excel
        /// </summary>
        Excel = 3,
        /// <summary>
        /// Fire
        /// </summary>
        Fire = 10,
        /// <summary>
        /// GrayScale
        /// </summary>
        GrayScale = 2,
        /// <summary>
        /// Light
        /// </summary>
        Light = 4,
        /// <summary>
        /// Pastel
        /// </summary>
        Pastel = 5,
        /// <summary>
        /// SeaGreen
        /// </summary>
        SeaGreen = 11,
        /// <summary>
        /// SemiTransparent
        /// </summary>
        SemiTransparent = 7,
    }

    /// <summary>
    /// ChartDataPointLabel
    /// </summary>
    [Serializable()]
    public enum ChartDataPointLabel
    {
        /// <summary>
        /// None
        /// </summary>
        None = 0,
        /// <summary>
        /// Value
        /// </summary>
        Value = 1,
        /// <summary>
        /// Category
        /// </summary>
        Category = 2,
    }
}
