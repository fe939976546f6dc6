/*
 * ThisProperty shares value 1 with ThisPropertyID; an unset value is Custom.
 */
using Alvinex.Core.Services.Common;
using Microsoft.AspNetCore.Http;

namespace Alvinex.Core.Models.SendMail;
public enum ReturnAddressMethod
{
    Custom = 0,
    ThisPropertyID = 1,
    Recipient = 2,
    ThisProperty = ThisPropertyID
};
