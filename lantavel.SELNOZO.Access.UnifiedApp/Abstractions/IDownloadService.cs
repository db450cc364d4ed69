using System;
using System.Threading;
using System.Threading.Tasks;
using lantavel.SELNOZO.Access.UnifiedApp.Models;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Downloads an app update and hands it to the installer.
    /// </summary>
    public interface IDownloadService
    {
        Task DownloadAndIntallAsync(string downloadUrl, IProgress<DownloadProgress> progessReporter, CancellationToken token);
    }
}
