/*
 * Checks that AsyncHelper.RunSync keeps HttpContext.Current visible inside the delegate it runs.
 * This is tested both for a delegate returning a value and for one returning a plain Task.
 */
using System.IO;
using System.Threading.Tasks;
using System.Web;
using Cybevex.Common;
using Xunit;

namespace Cybevex.Common.Tests
{
    public class AsyncHelperTests
    {
        [Fact]
        public void RunSyncHandsTheRequestToTheCallItRuns()
        {
            // platform.asmx's Login reads the request's cookies inside the call it runs through RunSync.
            var context = new HttpContext(new HttpRequest("", "http://localhost/platform.asmx", ""), new HttpResponse(new StringWriter()));
            HttpContext.Current = context;
            try
            {
                Assert.Same(context, AsyncHelper.RunSync(() => Task.FromResult(HttpContext.Current)));
                HttpContext seen = null;
                AsyncHelper.RunSync(() => { seen = HttpContext.Current; return Task.CompletedTask; });
                Assert.Same(context, seen);
            }
            finally
            {
                // Clearing the context in finally keeps it from reaching later tests on the same
                // thread.
                HttpContext.Current = null;
            }
        }
    }
}
