/*
 * Runs the ffmpeg and ffprobe command-line tools to join several videos into one file, or to
 * rewrap one MP4 as MPEG-TS, as a background process. Each public operation first calls Abort to
 * kill any earlier ffmpeg run and reset progress. It then probes every input with ffprobe,
 * requires matching video codec, frame size, audio codec and sample rate, and sums the durations.
 * ffmpeg then starts asynchronously, and its output lines feed a handler that turns the "time="
 * field into a percentage of that sum. Callers poll GetProgress and IsRunning, and temporary files
 * are deleted from a finalizer.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using System.Text.RegularExpressions;

namespace ElvaRia.VideoStitcher
{
	/// <summary>
	/// Thrown when ffmpeg or ffprobe cannot be started, either by the constructor's check or when a
	/// run or probe begins.
	/// </summary>
	public class FFMpegProcessLoadException : System.IO.FileLoadException
	{
		public FFMpegProcessLoadException(string message) : base(message) { }
	}

	/// <summary>
	/// Thrown when ffprobe output is empty, or lacks a duration, codec, frame size or sample rate,
	/// or lists a stream that is neither video nor audio.
	/// </summary>
	public class FileFormatException : System.FormatException
	{
		public FileFormatException(string message) : base(message) { }
	}

	/// <summary>
	/// Thrown when a later input's video or audio codec name differs from the first input's,
	/// compared case-insensitively.
	/// </summary>
	public class DifferentCodecsException : System.FormatException
	{
		public DifferentCodecsException(string message) : base(message) { }
	}

	/// <summary>
	/// Thrown when a later input's width or height differs from the first input's.
	/// </summary>
	public class DifferentFrameSizesException : System.FormatException
	{
		public DifferentFrameSizesException(string message) : base(message) { }
	}

	/// <summary>
	/// Thrown when a later input's audio sample rate differs from the first input's.
	/// </summary>
	public class DifferentAudioFormatException : System.FormatException
	{
		public DifferentAudioFormatException(string message) : base(message) { }
	}

	/// <summary>
	/// Thrown by GetProgress when ffmpeg has exited with a nonzero code before progress reached
	/// 100.
	/// </summary>
	public class OperationFailedException : System.InvalidOperationException
	{
		public OperationFailedException(string message) : base(message) { }
	}

	public class VideoStitcher
	{
		/// <summary>
		/// Limit for each ffprobe run and each -version check; a process still running after 3
		/// seconds is killed.
		/// </summary>
		private const int SMALL_PROCESS_TIMEOUT_IN_MILLISECONDS = 3000;

		/// <summary>
		/// The delayed deletion helper. It deletes files automatically when VideoStitcher object is destroyed
		/// </summary>
		private class DelayedFileDeleter
		{
			/// <summary>
			/// Null or empty names are ignored, so Stitch's transport-stream path, which leaves its
			/// list file name empty, registers nothing.
			/// </summary>
			public void RegisterToDelete(string fileName)
			{
				if (!string.IsNullOrEmpty(fileName))
				{
					_filesToDelete.Add(fileName);
				}
			}

			/// <summary>
			/// Each delete has its own catch, so a file that cannot be removed does not stop the
			/// remaining deletions.
			/// </summary>
			~DelayedFileDeleter()
			{
				foreach (var fileName in _filesToDelete)
				{
					try
					{
						File.Delete(fileName);
					}
					catch
					{
					}
				}
			}

			private List<string> _filesToDelete = new List<string>();
		}

		/// <summary>
		/// Video and audio properties of Video
		/// </summary>
		private class VideoHeader
		{
			public Double Duration { get; set; }
			public string VideoCodecName { get; set; }
			public int Width { get; set; }
			public int Height { get; set; }
			public string AudioCodecName { get; set; }
			public UInt64 AudioSampleRate { get; set; }
		}

		/// <summary>
		/// Runs each tool with -version, so construction fails with FFMpegProcessLoadException if
		/// either executable cannot be launched.
		/// </summary>
		public VideoStitcher()
		{
			ValidateProcess(FFMPEG_EXE_NAME);
			ValidateProcess(FFPROBE_EXE_NAME);
		}

		/// <summary>
		/// Kills any ffmpeg run still in progress when this object is finalized.
		/// </summary>
		~VideoStitcher()
		{
			Abort();
			_tempFileDeleter = null;
		}

		/// <summary>
		/// Returns as soon as ffmpeg starts, and the stream copy continues in the background. The
		/// h264_mp4toannexb filter rewrites H.264 from MP4 framing to the Annex B start-code form
		/// that MPEG-TS carries. The output file is registered for deletion when the deleter is
		/// finalized.
		/// </summary>
		public void ConvertMp4ToTs(string inputfile, string outputfile)
		{
			Abort();

			// Whole seconds only: for example, 12.7 s becomes 12, which is the divisor for
			// progress.
			_totalDuration = Math.Floor(ValidateVideoHeader(new List<string>{ inputfile }));

			_ffmpegProcess = new Process();
			_ffmpegProcess.StartInfo.FileName = FFMPEG_EXE_NAME;
			_ffmpegProcess.StartInfo.Arguments = "-y -i \"" + EscapeQuotes(inputfile) + "\" -async 1 -c copy -bsf:v h264_mp4toannexb -f mpegts \"" + EscapeQuotes(outputfile) + "\"";
			_ffmpegProcess.StartInfo.CreateNoWindow = true;
			_ffmpegProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
			_ffmpegProcess.StartInfo.UseShellExecute = false;
			_ffmpegProcess.StartInfo.RedirectStandardError = true;
			_ffmpegProcess.StartInfo.RedirectStandardOutput = true;
			// Both streams go to one handler because ffmpeg writes its progress lines to standard
			// error.
			_ffmpegProcess.OutputDataReceived += ErrorDataReceived;
			_ffmpegProcess.ErrorDataReceived += ErrorDataReceived; // use this event to monitor the progress
			if (!_ffmpegProcess.Start())
			{
				throw new FFMpegProcessLoadException("Process failed to start for unknown reason! Possible reason: Dependencies missing.");
			}
			_ffmpegProcess.BeginErrorReadLine();
			_ffmpegProcess.BeginOutputReadLine();
			_tempFileDeleter.RegisterToDelete(outputfile);
		}



		/// <summary>
		/// With transport_stream false, the inputs are listed in a temporary file for ffmpeg's
		/// concat demuxer. With it true, they are joined byte-wise through the concat protocol.
		/// Either way, the method returns once ffmpeg is running.
		/// </summary>
		public void Stitch(List<string> inputfiles, string outputfile, bool transport_stream = false)
		{
			this.Abort();

			_totalDuration = Math.Floor(ValidateVideoHeader(inputfiles));

			string inputListFile = String.Empty;
			// create input list file
			if (transport_stream == false)
			{
				inputListFile = Path.GetTempFileName();
				StreamWriter inputListFileWriter = new StreamWriter(inputListFile);
				inputListFileWriter.WriteLine("#ElvaRia video stitcher");
				for (int i = 0; i < inputfiles.Count(); ++i)
				{
					// Single quotes are escaped for the concat list syntax: it's.mp4 becomes
					// 'it'\''s.mp4', which closes the quote, adds an escaped quote and reopens it.
					inputListFileWriter.WriteLine("file '" + (inputfiles[i] ?? string.Empty).Replace("'", "'\\''") + "'");
				}
				inputListFileWriter.Close();
			}

			_ffmpegProcess = new Process();
			_ffmpegProcess.StartInfo.FileName = FFMPEG_EXE_NAME;
			if (transport_stream == false)
			{
				// -safe 0 lets the list contain absolute or otherwise unsafe paths.
				_ffmpegProcess.StartInfo.Arguments = "-y -f concat -safe 0 -i \"" + EscapeQuotes(inputListFile) + "\" -c copy \"" + EscapeQuotes(outputfile) + "\"";
			}
			else
			{
				// aac_adtstoasc converts ADTS-framed AAC from the TS inputs to the form MP4
				// stores, and faststart moves the index to the front of the file.
				_ffmpegProcess.StartInfo.Arguments = "-y -i \"concat:" + string.Join("|", inputfiles.Select(EscapeQuotes).ToArray()) + "\" -c copy -bsf:a aac_adtstoasc -movflags faststart \"" + EscapeQuotes(outputfile) + "\"";
			}
			_ffmpegProcess.StartInfo.CreateNoWindow = true;
			_ffmpegProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
			_ffmpegProcess.StartInfo.UseShellExecute = false;
			_ffmpegProcess.StartInfo.RedirectStandardError = true;
			_ffmpegProcess.StartInfo.RedirectStandardOutput = true;
			_ffmpegProcess.OutputDataReceived += ErrorDataReceived;
			_ffmpegProcess.ErrorDataReceived += ErrorDataReceived; // use this event to monitor the progress
			if (!_ffmpegProcess.Start())
			{
				throw new FFMpegProcessLoadException("Process failed to start for unknown reason! Possible reason: Dependencies missing.");
			}
			_ffmpegProcess.BeginErrorReadLine ();
			_ffmpegProcess.BeginOutputReadLine ();
			_tempFileDeleter.RegisterToDelete(inputListFile);
		}

		/// <summary>
		/// Returns 0 to 100. Once progress has reached 100, a nonzero exit code no longer raises an
		/// exception.
		/// </summary>
		public int GetProgress()
		{
			if (_progress != 100 && _ffmpegProcess != null && _ffmpegProcess.HasExited && _ffmpegProcess.ExitCode != 0)
			{
				throw new OperationFailedException("Stitching operation could not complete due to errors in file format.");
			}

			return _progress;
		}

		public bool IsRunning()
		{
			if (_ffmpegProcess == null)
			{
				return false;
			}
			return !_ffmpegProcess.HasExited;
		}

		/// <summary>
		/// Resets progress before stopping the old process. Reads are cancelled before Kill, and
		/// every exception here is swallowed.
		/// </summary>
		private void Abort()
		{
			_totalDuration = 0.0;
			_progress = 0;
			try
			{
				if (_ffmpegProcess != null)
				{
					_ffmpegProcess.CancelErrorRead();
					_ffmpegProcess.CancelOutputRead();
					if (!_ffmpegProcess.HasExited)
					{
						_ffmpegProcess.Kill();
					}
					_ffmpegProcess = null;
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Escapes double quotes so that a value stays a single quoted command line argument. Backslash
		/// separators become the platform's, since ffmpeg opens the path itself.
		/// </summary>
		private static string EscapeQuotes(string value)
		{
			// For example, a "b" becomes a \"b\" inside the surrounding quotes.
			return (value ?? string.Empty).Replace('\\', Path.DirectorySeparatorChar).Replace("\"", "\\\"");
		}

		/// <summary>
		/// Validates the video header and makes sure that the video files can be stitched.
		/// </summary>
		/// <returns>sum of duration.</returns>
		private Double ValidateVideoHeader(List<string> inputfiles)
		{
			// One Process object is reused for every file, with only its arguments changing
			// between runs.
			Double totalduration = 0.0;

			VideoHeader current = null;

			Process ffprobeProcess = new Process();
			ffprobeProcess.StartInfo.FileName = FFPROBE_EXE_NAME;
			ffprobeProcess.StartInfo.CreateNoWindow = true;
			ffprobeProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
			ffprobeProcess.StartInfo.UseShellExecute = false;
			ffprobeProcess.StartInfo.RedirectStandardError = true;
			ffprobeProcess.StartInfo.RedirectStandardOutput = true;

			foreach (var inputfile in inputfiles)
			{
				// its pulling back the XML of all streams in the file
				Double ffduration = 0.0;
				string vcodec = null;
				int width = 0, height = 0;
				string acodec = null;
				UInt64 asamplerate = 0;

				ffprobeProcess.StartInfo.Arguments =
					string.Format("-v quiet -print_format xml -show_format -show_streams \"{0}\"", EscapeQuotes(inputfile));

				if (!ffprobeProcess.Start())
				{
					throw new FFMpegProcessLoadException("FFProbe process failed to start for unknown reason! Possible reason: Dependencies missing.");
				}

				// Both streams are read to the end before waiting; standard error is read alongside,
				// so neither pipe can fill up and stall ffprobe. With -v quiet the XML arrives on
				// standard output, so standard error is normally empty.
				var errorText = ffprobeProcess.StandardError.ReadToEndAsync(); // ffprobe prints the output as standard error?
				// Reads until ffprobe closes standard output, so this blocks until the XML is
				// complete.
				string xmlString = ffprobeProcess.StandardOutput.ReadToEnd();
				xmlString = errorText.Result + xmlString;

				// A probe still running after the timeout is killed, and the text already read is
				// parsed anyway.
				if (!ffprobeProcess.WaitForExit(SMALL_PROCESS_TIMEOUT_IN_MILLISECONDS))
				{
					ffprobeProcess.Kill();
				}

				if (string.IsNullOrEmpty(xmlString))
				{
					throw new FileFormatException("Unable to read video information via ffprobe.");
				}

				XmlDocument doc = new XmlDocument();
				doc.LoadXml(xmlString);

				XmlNodeList formats = doc.GetElementsByTagName("format");

				if (formats != null)
				{
					// Only the first format element is read, and the invariant culture parses
					// "12.345" the same under any locale.
					ffduration = Convert.ToDouble(formats.Item(0).Attributes["duration"].Value, CultureInfo.InvariantCulture);
				}

				if (ffduration == 0.0)
				{
					throw new FileFormatException("Unable to read video duration.");
				}

				XmlNodeList streams = doc.GetElementsByTagName("stream");

				if (streams != null)
				{
					// If a file has several video or audio streams, the last one of each type sets
					// the values that get checked.
					foreach (XmlNode stream in streams)
					{
						string stream_type = stream.Attributes["codec_type"].Value;
						if (String.Compare(stream_type, "video", true) == 0)
						{
							vcodec = stream.Attributes["codec_name"].Value;
							width = Convert.ToInt32(stream.Attributes["width"].Value);
							height = Convert.ToInt32(stream.Attributes["height"].Value);
						}
						else if (String.Compare(stream_type, "audio", true) == 0)
						{
							acodec = stream.Attributes["codec_name"].Value;
							asamplerate = Convert.ToUInt64(stream.Attributes["sample_rate"].Value);
						}
						else
						{
							// A subtitle or data stream makes the whole file unacceptable.
							throw new FileFormatException(string.Format("Unknown codec type: {0}.", stream_type));
						}
					}
				}

				if (string.IsNullOrEmpty(vcodec))
				{
					throw new FileFormatException("Couldn't read video codec information.");
				}

				if (width <= 0 || height <= 0)
				{
					throw new FileFormatException("Couldn't read video frame size information.");
				}

				if (string.IsNullOrEmpty(acodec))
				{
					throw new FileFormatException("Couldn't read audio codec information.");
				}

				// The rate is unsigned, so this only rejects zero.
				if (asamplerate <= 0)
				{
					throw new FileFormatException("Couldn't read audio sample rate information.");
				}

				// The first file becomes the reference, and each later file is compared with it
				// rather than with its neighbour.
				if (current == null)
				{
					current = new VideoHeader();
					current.VideoCodecName = vcodec;
					current.Width = width;
					current.Height = height;
					current.AudioCodecName = acodec;
					current.AudioSampleRate = asamplerate;
				}
				else
				{
					if (String.Compare(current.VideoCodecName, vcodec, true) != 0)
					{
						throw new DifferentCodecsException("Input media files' video streams are encoded with different codecs.");
					}

					if (current.Width != width || current.Height != height)
					{
						throw new DifferentFrameSizesException("Input media files' video frame sizes are not equal.");
					}

					if (String.Compare(current.AudioCodecName, acodec, true) != 0)
					{
						throw new DifferentCodecsException("Input media files' audio streams are encoded with different codecs.");
					}

					if (current.AudioSampleRate != asamplerate)
					{
						throw new DifferentAudioFormatException("Input media files' audio sample rate are not equal.");
					}
				}

				totalduration += ffduration;
			}

			return totalduration;
		}

		/// <summary>
		/// Handle the output of stderr, and calculate current progress.
		/// </summary>
		/// <param name='obj'>
		/// Obj.
		/// </param>
		/// <param name='e'>
		/// Argument.
		/// </param>
		private void ErrorDataReceived(object obj, DataReceivedEventArgs e)
		{
			//Take for example, that your stderr is as follows:
			//frame=   16 fps=  0.0 q=3.5 size=      35kB time=00:00:00.63 bitrate= 453.1kbits/s    
			if(!string.IsNullOrEmpty(e.Data)
				&& _progress != 100
			   	&& !string.IsNullOrEmpty(e.Data))
			{
				// Match the current progress time, e.g. "time=00:00:00.63".
				Match match = Regex.Match(e.Data, patternTime);
				// A successful Match has one capture. Trace: time=00:01:05.40 gives 0 + 60 + 5 + 1
				// = 66 seconds, and with a total of 120 this gives Ceiling(55.0) = 55. The
				// hundredths group is not used.
				if (match.Captures.Count == 1)
				{
					// parses the time and split different section of it and convert them to seconds.
					var time = double.Parse(match.Groups[1].Value) * 3600.0 +
						double.Parse(match.Groups[2].Value) * 60 +
						double.Parse(match.Groups[3].Value)+
						1;//for transport_stream

					// ensure it doesn't go over 100;
					_progress = Math.Min((int)Math.Ceiling(100 * (time / _totalDuration)), 100);
				}
			}
		}

		/// <summary>
		/// Test whether the process is present.
		/// </summary>
		/// <param name='processName'>
		/// Process name, for example: "ffmpeg.exe"
		/// </param>
		private void ValidateProcess(string processName)
		{
			// Any failure, including Start throwing when the executable is not found, is rethrown
			// as FFMpegProcessLoadException.
			Process process = null;
			try
			{
				process = new Process();
				process.StartInfo.FileName = processName;
				process.StartInfo.Arguments = "-version";
				process.StartInfo.CreateNoWindow = true;
				process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

				if (!process.Start())
				{
					throw new FFMpegProcessLoadException(string.Format("Fail to load {0} or the process is not found.", processName));
				}

				if (!process.WaitForExit(SMALL_PROCESS_TIMEOUT_IN_MILLISECONDS))
				{
					process.Kill();
				}
			}
			catch (Exception)
			{
				throw new FFMpegProcessLoadException(string.Format("Fail to load {0} or the process is not found.", processName));
			}
		}

		/// <summary>
		/// Bare file names, so the executables are located by the system's normal search rather
		/// than a fixed path.
		/// </summary>
		private static string FFMPEG_EXE_NAME = "ffmpeg.exe";
		private static string FFPROBE_EXE_NAME = "ffprobe.exe";
		/// <summary>
		/// Groups 1 to 3 are hours, minutes and seconds, group 4 is hundredths, and the unescaped
		/// dot matches any character.
		/// </summary>
		private static string patternTime = @"time=(\d{2}):(\d{2}):(\d{2}).(\d{2})"; // reads when time is output format 00:00:00.00

		/// <summary>
		/// Written by the output handler on event threads and read by GetProgress, and it never
		/// exceeds 100.
		/// </summary>
		private int _progress;
		private DelayedFileDeleter _tempFileDeleter = new DelayedFileDeleter();
		/// <summary>
		/// Floored sum of the input durations in seconds, and it is reset to 0 by Abort.
		/// </summary>
		private Double _totalDuration;
		/// <summary>
		/// The current ffmpeg run: null before the first operation and after a successful Abort.
		/// </summary>
		private Process _ffmpegProcess;
	}
}
