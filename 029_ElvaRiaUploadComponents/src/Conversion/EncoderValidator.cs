/*
 * Checks that the H.264 MP4 conversion path can be set up for a given video file by building a
 * conversion graph for it. The validator owns a ServiceContainer chained to a parent provider, and
 * the working directory comes from the CvTempFileController service. ValidateH264EncoderComponents
 * gets that directory and fills a single-file ConversionContext with fixed profile and encoder
 * values. It then creates a convert graph from the context, applies the MP4 profile and encoder,
 * and builds it. Dispose releases the container.
 */
using System;
using System.ComponentModel.Design;
using CaptureAndConvert.Graphs;
using ElvaRia.Components.MediaEditor.VideoConversion;
using ElvaRia.Components.ProfileManager;
using ElvaRiaPackageUtil;
using CaptureAndConvert;

namespace ElvaRia.Upload.Components.Conversion
{
    /// <summary>
    /// For testing purpose. A valid encoder should be downloaded and unpacked in the path
    /// </summary>
    public class EncoderValidator : IServiceProvider, IDisposable
    {
        /// <summary>
        /// Set once the container has been released, so later Dispose calls and the finalizer do
        /// nothing.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose( bool disposing )
        {
            if (!this.disposed)
            {
                try
                {
                    // Any exception from releasing the container is swallowed, so the flag below
                    // is still set and disposal is not retried.
                    this.services.Dispose();
                }
                catch
                {
                }
                this.disposed = true;
            }
        }

        #endregion

        object IServiceProvider.GetService( Type serviceType )
        {
            // Lookups go to the container, which passes requests it cannot answer to the parent
            // provider given to the constructor.
            if (null != this.services)
                return this.services.GetService(serviceType);
            else
                return null;
        }

        /// <summary>
        /// Used for getting the parent's service container.
        /// </summary>
        public EncoderValidator( IServiceProvider parentProvider ) {
            services = new ServiceContainer(parentProvider);
        }

        ~EncoderValidator( )
        {
            this.Dispose(false);
        }


        /// <summary>
        /// Validate H.264 Encoder Component
        /// </summary>
        /// <param name="filePath">Path of a valid video file</param>
        public void ValidateH264EncoderComponents(string filePath)
        {
            // The temp directory becomes the target directory of the conversion, so graph output
            // goes there.
            string tempDirPath = this.GetTempWorkingDirPath();
            ConversionContext context =
                this.CreateDefaultConversionContext(filePath, tempDirPath);

            ValidateConversionGraph(context);
        }

        private string GetTempWorkingDirPath()
        {
            var tempFileController = this.GetService<CvTempFileController>();
            return tempFileController.TempPath;
        }

        /// <summary>
        /// Create Default Conversion Context
        /// </summary>
        private ConversionContext CreateDefaultConversionContext(
            string filePath, string dirPath)
        {
            ConversionContext context = new ConversionContext();

            context.ApplicationSource = ApplicationSource.LivecastStandard;
            // The arrays match up as one source file with one enabled segment and an empty
            // split-point list.
            context.EnabledSegments = new bool[] { true };
            context.SourceFileNames = new string[] { filePath };
            context.SplitPoints = new long[] { };
            context.Strategy = ConversionStrategy.Mp4;
            context.UseFrame = false;

            context.TargetDirectory = dirPath;

            // These keys are read back with the same strings in ValidateConversionGraph, so a key
            // renamed on only one side breaks that lookup.
            context.SetValue("ProfileValue", Profiles.Livecast);
            context.SetValue("MP4Profile", MP4Profiles.HDEncode);
            context.SetValue("H264Encoder", H264Encoder.ElvaRia);

            return context;
        }
        private void ValidateConversionGraph( ConversionContext context )
        {

            ApplicationSource app = context.ApplicationSource;

            using ( ConvertGraph convertGraph = CaptureAndConvert.GraphCreator.CreateConvertGraph(
                       app,
                       VideoContainerType.Single,     // We always use single video container now
                       context.SplitPoints,
                       context.UseFrame,
                       context.EnabledSegments,
                       context.GetFirstSourceFile( ),
                       context.TargetDirectory
                       ) )
            {
                Profiles profile = context.GetValue<Profiles>("ProfileValue");
                MP4Profiles mp4Profile = context.GetValue<MP4Profiles>("MP4Profile");
                convertGraph.MP4Profile = mp4Profile;

                H264Encoder encoder = context.GetValue<H264Encoder>("H264Encoder");
                convertGraph.H264EncoderInUse = encoder;

                // Exceptions from Build are not caught here and reach the caller of
                // ValidateH264EncoderComponents, while the using block still disposes the graph.
                convertGraph.Build( );
            }


        }

    }
}
