/*
 * A file-producing result whose Status records which step of the letter process it has reached or
 * how it ended.
 */
using Alvinex.Core.BlobStorage;

namespace Alvinex.Core.Models.Common
{
    public class MailFuzeResult : CorePFResult<AzureFileDefinition>
    {
        public ProcessStatus Status { get; set; }

        /// <summary>
        /// Members are numbered from 0 in order, so RunTemplate is 0 and GenerateFile is 1.
        /// Inserting a member shifts the numbers of every member after it.
        /// </summary>
        public enum ProcessStatus
        {
            RunTemplate,
            GenerateFile,
            TweakFile,
            DownloadFile,
            CollateFile,
            Processing,
            Success,
            Success_DocumentScaled,
            Failed,
            Error,
            BadLetter,
            ZeroPageFiles,
            ToBeSplit,
            SplittingFilesByPageMarker,
            Generation,
            BeginFuzeData,
            InitialProcessingComplete,
            CombinedLetterRetrievalInitiated,
            CombinedLetterRetrievalStarted,
            CompletedMailFuzeProcess,
            NotificationComplete,
            NotificationError,
            // ManageAmericaLetterGenerator names the generating step this way.
            GeneratLetter = GenerateFile
        }
    }
}
