// Namespaces the plug-in's files name in using directives whose types they do not use (the
// device import and the OpenAPI client live in DRADEVIO.bt.psda.Plugin and
// DRADEVIO.bt.psda.Plugin.LMU.OpenAPI); declared so those directives resolve.
namespace MfpImport
{
}

namespace OpenAPIComMng
{
}

namespace DRADEVIO.bt.psda.Core.DataContainer
{
}
