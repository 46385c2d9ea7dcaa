/*
 * Defines ROOT_CATEGORY_ID as the shared constant 0 for the root category.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	internal class Constants
	{
		public const int ROOT_CATEGORY_ID = 0;
	}
}
