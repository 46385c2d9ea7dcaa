/*
 * Creates the Intel codec info manager behind the ICodecInfoManager interface, passing the
 * caller's service provider straight through.
 */
using System;
using System.Xml.Serialization;
using ElvaRia.Upload.Accelerate.Controllers;

namespace ElvaRia.Upload.Accelerate
{
    public static class CodecInfoManagerFactory
    {
        public static ICodecInfoManager CreateIntelCodecInfoManager(IServiceProvider parentProvider)
        {
            return new IntelCodecInfoManager(parentProvider);
        }
    }
}
