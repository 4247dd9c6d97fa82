using System;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Carries what a note list item needs: its type, full path, display text and whether an
    /// annotation may be added. All fields are read-only after construction.
    /// </summary>
    public class NoteTagData
    {
        #region getters and setters

        public string NotePath
        {
            get { return _path; }
        }

        public string Text
        {
            get { return _text; }
        }


        public bool Addable
        {
            get { return _addable; }
        }

        public Notes.NoteType Type
        {
            get
            {
                return _notetype;
            }
        }

        #endregion

        #region constructors

        /// <summary>
        /// Leaves the path and text empty, the type at its default value and Addable false.
        /// </summary>
        public NoteTagData()
        {

        }

        /// <summary>
        /// Builds tag.
        /// </summary>
        /// <param name="nt">The note type of the item that generated the tag</param>
        /// <param name="fullpath">The full path of the note.</param>
        /// <param name="text">The name of the photo, exp results, report name, video or the body of a text note</param>
        /// <param name="addable">If true, then this note can have an annotation added to it.</param>
        public NoteTagData(Notes.NoteType nt, string fullpath, string text, bool addable)
        {
            _notetype = nt;
            _path = fullpath;
            _text = text;
            _addable = addable;
        }

        private bool _addable = false;
        private Notes.NoteType _notetype;
        private string _path = "";
        private string _text = "";
        #endregion

        #region static class methods

        /// <summary>
        /// Returns true if the note type is a multi-note such as photo, video, etc.
        /// </summary>
        /// <param name="nt">thr note type</param>
        /// <returns>true if a multi</returns>
        public static bool IsMultiNote(Notes.NoteType nt)
        {
            // Other note types, such as a plain text note, return false. A new type that stores
            // several items must be added here too.
            return ((nt == Notes.NoteType.ExpResults)
                || (nt == Notes.NoteType.Report)
                || (nt == Notes.NoteType.XMLForm)
                || (nt == Notes.NoteType.Photos)
                || (nt == Notes.NoteType.Videos)
                || (nt == Notes.NoteType.User));

        }

        #endregion



    }
}
