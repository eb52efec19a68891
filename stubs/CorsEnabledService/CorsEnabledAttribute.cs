// Stand-in for CorsEnabledService.CorsEnabledAttribute of the CorsEnabledService WCF hosting library: marks an
// operation as answering cross-origin (CORS) calls. Under CorsEnabledServiceHost every operation of the hosted
// contract gets the CORS reply headers and its OPTIONS preflight answered, so the mark changes nothing more.
using System;

namespace CorsEnabledService
{
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = false)]
    public class CorsEnabledAttribute : Attribute
    {
    }
}
