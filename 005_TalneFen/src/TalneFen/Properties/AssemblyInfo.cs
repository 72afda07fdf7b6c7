using System.Runtime.CompilerServices;

// OutQ.exe uses the OutQ.Properties.Resources compiled into this assembly (one copy).
[assembly: InternalsVisibleTo("OutQ")]
// ConfigProg.exe compiles frmOutQFreeze (005_TalneFen/src/ConfigProg), which uses the same resources.
[assembly: InternalsVisibleTo("ConfigProg")]
