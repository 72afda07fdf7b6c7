// The files import these two namespaces without using anything of them; they only have to exist.
namespace GenUtil
{
    internal static class NamespaceGenUtil { }
}

namespace GenUtilC.GenRex
{
    internal static class NamespaceGenRex { }
}
