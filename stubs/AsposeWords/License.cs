// Stand-in for Aspose.Words (Aspose.Words.License): no licence file can be had, so SetLicense always refuses.
using System;

namespace Aspose.Words
{
    public class License
    {
        public void SetLicense(string licenseName)
        {
            throw new InvalidOperationException("The licence '" + licenseName + "' could not be verified.");
        }
    }
}
