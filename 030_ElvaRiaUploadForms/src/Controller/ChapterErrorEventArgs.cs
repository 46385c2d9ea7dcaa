/*
 * Event data for a chapter that failed: it extends ChapterEventArgs with an error message and the
 * exception, the message starting empty and the exception null. Also holds CvRecordEventArgs, the
 * base of the chapter and record event data, which carries its payload in an untyped Tag.
 */
using System;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller
{
    class ChapterErrorEventArgs : ChapterEventArgs
    {
        //=============================================================================//
        // ChapterErrorEventArgs's Fields
        //=============================================================================//
        private string strErrMsg;
        private Exception hdlEx;



        //=============================================================================//
        // ChapterErrorEventArgs's Properties
        //=============================================================================//
        /// <summary>
        /// Gets or sets the error message.
        /// </summary>
        /// <value> <see cref="string"/> </value>
        internal string ErrorMessage
        {
            get { return this.strErrMsg; }
            set 
            {
                // Null is stored as string.Empty, so ErrorMessage never returns null.
                if (value == null)
                {
                    this.strErrMsg = string.Empty;
                }
                else
                {
                    this.strErrMsg = value;
                }
            }
        }

        
        /// <summary>
        /// Gets or sets the exception.
        /// </summary>
        /// <value> <see cref="Exception"/> </value>
        internal Exception Exception
        {
            // Stays null unless a caller sets it, so handlers must check it before use.
            get { return this.hdlEx; }
            set { this.hdlEx = value; }
        }



        //================================================================//
        // ChapterErrorEventArgs's Constructors
        //================================================================//
        internal ChapterErrorEventArgs(ClkPackage.Chapter lpClkChapter)
            : base(lpClkChapter)
        {
            //================================================================//
            // Initialize properties
            //================================================================//
            this.strErrMsg = string.Empty;
            this.hdlEx = null;
        }
    }


    class CvRecordEventArgs : EventArgs
    {
        object hdlObjTag;


        /// <summary>
        /// Typed accessors in derived classes, such as ChapterEventArgs.ChapterDetails and
        /// RecordEventArgs.RecordDetails, cast this value, so it must hold the type the derived
        /// class expects.
        /// </summary>
        internal object Tag
        {
            get
            {
                return this.hdlObjTag;
            }
            set
            {
                this.hdlObjTag = value;
            }
        }


        internal CvRecordEventArgs()
        {
            // A new instance carries no payload until a derived constructor or the Tag setter
            // fills it.
            this.hdlObjTag = null;
        }
    }
}
