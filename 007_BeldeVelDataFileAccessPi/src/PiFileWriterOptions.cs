/*
 * Holds the one setting PiFileWriter checks after writing, whether to read the file back, which is
 * on by default.
 */
namespace BeldeVel.DataFileAccess.Pi
{
    public class PiFileWriterOptions
    {
        bool openWrittenFile = true;

        public PiFileWriterOptions()
        {

        }

        public bool OpenWrittenFile
        {
            get
            {
                return openWrittenFile;
            }
            set
            {
                openWrittenFile = value;
            }
        }
    }
}
