/*
 * Walks a precomputed MatchCollection over a fixed input string and tracks each match's start and
 * end, plus where the previous match ended. ReplaceAll and Replace use that state to rebuild the
 * input, writing the text between matches and the Match.Result of each match into a JsonWriter.
 * Reset starts the walk; both the constructor and ReplaceAll call it.
 */
using System;
using System.Text.RegularExpressions;

namespace nsoftware.IPWorksBLE.Cryptography {
    internal sealed class MatchCursor {
        private MatchCollection matches = null;
        private int matchIndex = 0;
        private Match currentMatch = null;
        private int matchStart = 0;
        private int matchEnd = 0;
        private int previousEnd = 0;
        /// <summary>
        /// Only Reset sets this, recording whether the collection had a first match; AtEnd returns
        /// it.
        /// </summary>
        private bool hasMatch = false;
        private string input = "";
        public MatchCursor(string text, MatchCollection matchCollection) {
            input = text;
            this.matches = matchCollection;
            Reset();
        }
        public bool AtEnd() {
            return hasMatch;
        }
        public bool MoveNextMatch() {
            bool found = false;
            // A null collection leaves found false and the current match unchanged.
            if (this.matches != null) {
                found = matchIndex < this.matches.Count;
                if (found) {
                    currentMatch = this.matches[matchIndex++];
                    // Saving the end of the match being left lets GetTextBeforeMatch span from
                    // there to this match's start.
                    previousEnd = matchEnd;
                    matchStart = currentMatch.Index;
                    matchEnd = matchStart + currentMatch.Length;
                } else {
                    currentMatch = null;
                }
            }
            return found;
        }
        public string GetGroupValue(int group) {
            // This needs a current match: called before the first match or after the last one,
            // currentMatch is null.
            return currentMatch.Groups[group].Value;
        }
        public void Reset() {
            matchIndex = 0;
            currentMatch = null;
            matchStart = 0;
            matchEnd = 0;
            previousEnd = 0;
            hasMatch = MoveNextMatch();
        }
        public string GetTextBeforeMatch() {
            return DataUtil.vv(input, previousEnd, matchStart);
        }
        public void AppendReplacement(JsonWriter writer, string replacement) {
            // Match.Result expands substitutions such as $1 in the replacement against the current
            // match.
            writer.IX(currentMatch.Result(replacement));
        }
        public string GetRemainder() {
            return DataUtil.JJ(input, matchEnd);
        }
        /// <summary>
        /// Skips the do-while when there is no match, because it appends a replacement before testing.
        /// Example: input "a1b2c" with matches "1" and "2" writes "a", R, "b", R, "c".
        /// </summary>
        public void ReplaceAll(JsonWriter writer, string replacement) {
            Reset();
            if (hasMatch) do {
                writer.IX(GetTextBeforeMatch());
                AppendReplacement(writer, replacement);
            }
            while (MoveNextMatch());
            writer.IX(GetRemainder());
            // This puts the cursor back on its first match, so it can be walked or replaced again.
            Reset();
        }
        public string Replace(string replacement) {
            JsonWriter writer = new JsonWriter();
            ReplaceAll(writer, replacement);
            return writer.Y();
        }
    }
}
