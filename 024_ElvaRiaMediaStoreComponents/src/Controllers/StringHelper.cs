/*
 * Small string helpers: one normalizes newlines, and one builds a flat JSON object from string
 * properties.
 */
using System.Collections.Generic;

namespace ElvaRia.MediaStore.Components.Controllers
{
	internal static class StringHelper
	{
		#region Methods
		/// <summary>
		/// Null or empty input gives an empty string. Each \n becomes Environment.NewLine, so on
		/// Windows an existing \r\n turns into \r\r\n.
		/// </summary>
		public static string FormatNewline(string source)
		{
			if (string.IsNullOrEmpty(source) == true)
				return string.Empty;

			return source.Replace("\n", System.Environment.NewLine);
		}

		/// <summary>
		/// Skips entries whose value is null or empty and joins the rest with ", ", e.g. a=1, b=""
		/// gives {"a": "1"}, and an empty dictionary gives {}; names and values are placed between
		/// quotes verbatim.
		/// </summary>
		public static string GenerateJsonString(Dictionary<string, string> properties)
		{
			var jsonString = "{";
			var pos = 0;
			foreach (var name in properties.Keys)
			{
				if (!string.IsNullOrEmpty(properties[name]))
				{
					if (pos > 0)
					{
						jsonString += ", ";
					}
                    jsonString += $"\"{name}\": \"{properties[name]}\"";
					pos++;
				}
			}

			jsonString += "}";
			return jsonString;
		}
		#endregion
	}
}
