/*
 * Lists Rentvine letters for a template object type and object, and downloads a single letter as a
 * raw stream.
 */
using Alvinex.Core.Models.Rentvine.Returns;
using Alvinex.Core.ResilientApi;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;

namespace Alvinex.Core.Services.Rentvine
{
    public class LetterService : RentvineServiceBase
    {
        public LetterService(
        IRentvineApiClientFactory rentvineApiClientFactory)
            : base(rentvineApiClientFactory)
        {
        }

        /// <summary>
        /// Both IDs become consecutive path segments, for example (3, 120) gives
        /// api/manager/letters/3/120.
        /// </summary>
        public async Task<List<GetLettersReturn>?> GetLetters(int templateObjectTypeID, int objectID)
        {
            var request = await BuildRequest($"api/manager/letters/{templateObjectTypeID}/{objectID}");

            return await request.SendAsync<List<GetLettersReturn>>();
        }

        /// <summary>
        /// Calls the same endpoint as CombinedLetterService.GetLetter, but returns the stream to
        /// the caller through SendAsync&lt;Stream&gt;, without a file name or blob save.
        /// </summary>
        public async Task<Stream?> DownloadLetter(int letterID)
        {
            var request = await BuildRequest($"api/manager/letters/{letterID}/download");

            return await request.SendAsync<Stream>();
        }
    }
}
