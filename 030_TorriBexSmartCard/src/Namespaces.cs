// Namespaces that the files name in using lines and that hold no type of their own.
namespace TorriBex.SmartCard.TLV { }
namespace TorriBex.SmartCard.Crypto { }
namespace TorriBex.SmartCard.Container.Generic { }
namespace TorriBex.SmartCard.Logging { }
