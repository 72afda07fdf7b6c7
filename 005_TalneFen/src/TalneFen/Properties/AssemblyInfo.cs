using System.Runtime.CompilerServices;

// OutQ.exe uses the OutQ.Properties.Resources compiled into this assembly (one copy).
[assembly: InternalsVisibleTo("OutQ")]
