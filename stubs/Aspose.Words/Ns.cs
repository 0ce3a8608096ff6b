namespace Aspose.Words { class _A {} }
namespace Aspose.Words.Fields { class _A {} }
namespace Aspose.Words.Tables { class _A {} }
namespace Aspose.Words.Replacing { class _A {} }
namespace Aspose.Words.Saving { class _A {} }
namespace Aspose.Words.Lists { class _A {} }
namespace Aspose.Words.Drawing { class _A {} }
