/*
 * Builds CvMediaConvertAlternative objects, each describing one conversion job: source path,
 * destination path, encoder, profile and output format. CreateConverter sends Video and Audio
 * requests to the matching builder. The video builder chooses the encoder from the encoder mode,
 * and chooses the MP4 profile from the target data location and the global high-quality flag. The
 * video and audio builders get their destination path from FilePathFinder, using the cache root,
 * checksum and location. The VC-1 builder uses a destination path given by the caller.
 */
namespace ElvaRia.Upload.Components.Conversion
{
	public class CvMediaConvertFactory {
		public static CvMediaConvertAlternative CreateMediaConvertAlternative(
			string filePath,
			string localCacheRootDirPath,
			string checksum,
			ElvaRia.Upload.Components.Controller.Database.DataLocations location,
			int h264EncoderMode) {

			// The flag is read once into a local, and every location branch below uses it to
			// choose between the LC profile variant and the plain one.
			bool isProfileManagerEnableHQ = CvProfileManager.HighQualityConversionEnabled;
			var converter = new CvMediaConvertAlternative();
			converter.SourceFilePath = filePath;
			converter.DestinationFilePath = ElvaRia.Upload.Components.Data.FilePathFinder.GetConvertedFilePath(
				localCacheRootDirPath, checksum, location, ElvaRiaPackageUtil.ClkPackage.ObjectType.Video);

			// Mode 0 selects the Microsoft encoder and mode 2 selects Adobe Flash. Mode 3, and any
			// other value such as 1 or -1, selects X264.
			switch (h264EncoderMode) {
				case 0:
					converter.H264Encoder = CaptureAndConvert.H264Encoder.Microsoft;
					break;
				case 3:
					converter.H264Encoder = CaptureAndConvert.H264Encoder.X264;
					break;
				case 2:
					converter.H264Encoder = CaptureAndConvert.H264Encoder.AdobeFlash;
					break;
				default:
					converter.H264Encoder = CaptureAndConvert.H264Encoder.X264;
					break;
			}
			// MP4 output with the MP4 profile value is the default here. Only the final else
			// branch below replaces both, for locations that are not one of the five MP4 sizes.
			converter.ProfileValue = ElvaRia.Components.ProfileManager.Profiles.MP4;
			converter.DestinationFormat = ElvaRia.Components.MediaEditor.VideoConversion.ConversionStrategy.Mp4;

			// For example, MP4_480 with high quality enabled yields Classroom480LC, and with it
			// disabled yields Classroom480. The 720 branch also changes profile family, from
			// Headquarters720LC to Classroom720.
			if (location == ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_240) {
				if (isProfileManagerEnableHQ == true) {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.MobilePhone240LC;
				} else {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.Mobile240;
				}
			} else if (location == ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_360) {
				if (isProfileManagerEnableHQ == true) {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.MobilePhone360LC;
				} else {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.Mobile360;
				}
			} else if (location == ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_480) {
				if (isProfileManagerEnableHQ == true) {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.Classroom480LC;
				} else {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.Classroom480;
				}
			} else if (location == ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_720) {
				if (isProfileManagerEnableHQ == true) {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.Headquarters720LC;
				} else {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.Classroom720;
				}
			} else if (location == ElvaRia.Upload.Components.Controller.Database.DataLocations.MP4_1080) {
				if (isProfileManagerEnableHQ == true) {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.Headquarters1080LC;
				} else {
					converter.Mp4Profile = CaptureAndConvert.MP4Profiles.Headquarters1080;
				}
			} else {
				// Any other location converts to WMV at a fixed 300 kbps with no profile value.
				// The encoder chosen by the switch above stays set on the object, and Mp4Profile
				// is not assigned.
				converter.UserVideoBitrateKbps = 300;
				converter.ProfileValue = null;
				converter.DestinationFormat = ElvaRia.Components.MediaEditor.VideoConversion.ConversionStrategy.Wmv;
			}

			return converter;
		}

		/// <summary>
		/// Audio always gets the Adobe Flash encoder, the Headquarters720LC profile and MP4 output,
		/// whatever the location. Its destination path is computed exactly as the video builder
		/// computes it.
		/// </summary>
		public static CvMediaConvertAlternative CreateAudioConvertAlternative(
			string srcFilePath,
			string localCacheRootDirPath,
			string checksum,
			ElvaRia.Upload.Components.Controller.Database.DataLocations location) {

			return new CvMediaConvertAlternative() {
				SourceFilePath = srcFilePath,
				DestinationFilePath = ElvaRia.Upload.Components.Data.FilePathFinder.GetConvertedFilePath(
					localCacheRootDirPath, checksum, location, ElvaRiaPackageUtil.ClkPackage.ObjectType.Video),
				H264Encoder = CaptureAndConvert.H264Encoder.AdobeFlash,
				Mp4Profile = CaptureAndConvert.MP4Profiles.Headquarters720LC,
				ProfileValue = null,
				DestinationFormat = ElvaRia.Components.MediaEditor.VideoConversion.ConversionStrategy.Mp4
			};
		}

		public static CvMediaConvertAlternative CreateConverter(
			string srcFilePath,
			string localCacheRootDirPath,
			string checksum,
			ElvaRia.Upload.Components.Controller.Database.DataLocations location,
			int h264EncoderMode,
			ElvaRiaPackageUtil.ClkPackage.ObjectType mediaType) {

			// Only Video and Audio produce a converter. Any other media type returns null, so
			// callers have to check the result before using it.
			if (mediaType == ElvaRiaPackageUtil.ClkPackage.ObjectType.Video) {
				return CvMediaConvertFactory.CreateMediaConvertAlternative(srcFilePath, localCacheRootDirPath, checksum,
					location, h264EncoderMode);
			} else if (mediaType == ElvaRiaPackageUtil.ClkPackage.ObjectType.Audio) {
				return CvMediaConvertFactory.CreateAudioConvertAlternative(srcFilePath, localCacheRootDirPath, checksum, location);
			} else {
				return null;
			}
		}

		/// <summary>
		/// The caller supplies the destination path directly, and the output format is always WMV.
		/// H264Encoder and Mp4Profile are not assigned here.
		/// </summary>
		public static CvMediaConvertAlternative CreateVc1MediaConverterAlternative(
			string sourceFilePath,
			string destinationFilePath,
			CaptureAndConvert.ApplicationSource profileType,
			ElvaRia.Components.ProfileManager.Profiles profileValue) {

			return new CvMediaConvertAlternative() {
				SourceFilePath = sourceFilePath,
				DestinationFilePath = destinationFilePath,
				DestinationFormat =
					ElvaRia.Components.MediaEditor.VideoConversion.ConversionStrategy.Wmv,
				ProfileType = profileType,
				ProfileValue = profileValue
			};
		}
	}
}
