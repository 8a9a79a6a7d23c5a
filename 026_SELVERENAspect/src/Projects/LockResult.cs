/*
 * Records the outcome of LockFile.GetLock: each Mark method sets the user and at most one flag.
 */
namespace SELVEREN.Aspect.Projects {
    public class LockResult {
        public LockFile LockFile {
            get; private set;
        }

        public bool Abandoned {
            get; private set;
        }

        public bool Reclaimed {
            get; private set;
        }

        public bool Failed {
            get; private set;
        }

        public string User {
            get; private set;
        }

        public void MarkAbandoned(string user) {
            Abandoned = true;
            User = user;
        }

        public void MarkReclaimed(string user, LockFile lockFile) {
            User = user;
            LockFile = lockFile;
            Reclaimed = true;
        }

        public void MarkFailed(string user) {
            Failed = true;
            User = user;
        }

        /// <summary>
        /// Ownership sets no flag, so an owned result is one with none of Abandoned, Reclaimed or
        /// Failed set. LockFile is set only here and in MarkReclaimed.
        /// </summary>
        public void MarkOwned(string user, LockFile lockFile) {
            LockFile = lockFile;
            User = user;
        }
    }
}
