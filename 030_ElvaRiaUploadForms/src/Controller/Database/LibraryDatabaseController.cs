/*
 * Database wrapper opened on the library file at CvState.DatabaseFilePath.
 */
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller.Database
{
	class LibraryDatabaseController : ElvaRiaPackageUtil.Database
    {
        internal LibraryDatabaseController() : base(CvState.DatabaseFilePath) { }
	}
}
