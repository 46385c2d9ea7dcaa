/*
 * Builds converters for external encoding tools, and checks that the given directory exists before
 * building each one. The composite method sends each requested type to the matching
 * single-converter factory, so every entry passes the same directory check. It then wraps the
 * resulting list in one composite converter. Types other than IntelQuickSync and Elecard add no
 * entry.
 */
using System.IO;

namespace ElvaRia.Upload.Accelerate
{
    public static class FileConverterFactory
    {
        /// <summary>
        /// Creates intel QuickSync h264 converter.
        /// </summary>
        /// <param name="workingDirPath">binary directory of the converter executable.</param>
        public static IFileConverter CreateH264Converter(System.IServiceProvider parentProvider, string workingDirPath)
        {
            // A null, empty or missing path throws before construction, so no H264 converter is
            // built with a working directory that does not exist.
            if (string.IsNullOrEmpty(workingDirPath) || Directory.Exists(workingDirPath) == false)
            {
                throw new DirectoryNotFoundException(string.Format("cannot find binary directory. {0}", workingDirPath));
            }

            return new Controllers.H264FileConverter(parentProvider) { WorkingDirPath = workingDirPath };
        }

        public static IFileConverter CreateH264ElecardConverter(System.IServiceProvider parentProvider, string workingDirPath)
        {
            if (string.IsNullOrEmpty(workingDirPath) || Directory.Exists(workingDirPath) == false)
            {
                throw new DirectoryNotFoundException(string.Format("cannot find binary directory. {0}", workingDirPath));
            }

            return new Controllers.H264ElecardFileConverter(parentProvider) { WorkingDirPath = workingDirPath };
        }

        /// <summary>
        /// Creates DVC VC1 converter.
        /// </summary>
        /// <param name="parentProvider">The parent provider.</param>
        /// <param name="executableDirPath">The executable directory path.</param>
        public static IFileConverter CreateDvcVc1Converter(System.IServiceProvider parentProvider, string executableDirPath)
        {
            if (string.IsNullOrEmpty(executableDirPath) || Directory.Exists(executableDirPath) == false)
            {
                // Unlike the two H264 factories, a missing directory here throws
                // FileNotFoundException, so callers catching DirectoryNotFoundException will not
                // catch it.
                throw new FileNotFoundException(string.Format("Cannot find executable directory. {0}", executableDirPath));
            }

            return new Controllers.DvcVc1FileConverter(parentProvider) { ExecutableDirPath = executableDirPath };
        }

        public static IFileConverter CreateCompositConverter(System.IServiceProvider parentProvider, string workingDirPath, System.Collections.Generic.List<Controllers.ConverterTypes> converterTypeList)
        {
            System.Collections.Generic.List<IFileConverter> converterList = new System.Collections.Generic.List<IFileConverter>();

            IFileConverter converter;

            // Duplicate types each produce their own converter instance, in list order. A null
            // list throws NullReferenceException when the loop starts.
            foreach (Controllers.ConverterTypes type in converterTypeList)
            {
                converter = null;
                switch (type)
                {
                    case Controllers.ConverterTypes.IntelQuickSync:
                        // A bad workingDirPath throws on the first recognized type, and no
                        // composite is returned. An empty list, or one with no recognized types,
                        // still yields a composite whose Converters list is empty.
                        converter = CreateH264Converter(parentProvider, workingDirPath);

                        converterList.Add(converter);
                        break;
                    case Controllers.ConverterTypes.Elecard:
                        converter = CreateH264ElecardConverter(parentProvider, workingDirPath);

                        converterList.Add(converter);
                        break;
                }
            }

            IFileConverter compositConverter = new Controllers.CompositFileConverter(parentProvider)
            {
                Converters = converterList
            };

            return compositConverter;
        }
    }
}
