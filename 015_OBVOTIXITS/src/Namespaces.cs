// Namespaces that the files import and that hold nothing they use.
namespace ITSSBrowser.Utils { }
namespace ITSSBrowser.IO { }
namespace VELTADOR.Media { }
namespace VELTADOR.ExtensionMethods { }
namespace VELTADOR.SessionRecorder { }
namespace OBVOTIX.LoggingManager { }
