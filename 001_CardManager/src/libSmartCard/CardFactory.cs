using libPCSC;
using libPCSC.pcscWrapper;
using libSmartCard.UI;

namespace libSmartCard;

/// <summary>
/// The PC/SC context: lists the readers, connects to a card, and reports cards put in or taken out
/// from a watcher thread.
/// </summary>
public class CardFactory
{
    private readonly IpcscWrapper wrapper;
    private readonly nuint context;
    /// <summary>The watcher has a context of its own: pcsc-lite lets no other call through a context while it waits.</summary>
    private readonly nuint watchContext;
    private readonly Thread watcher;
    private volatile bool stopped;

    /// <summary>
    /// pcsc-lite answers the same calls as winscard on Windows, so both use the local wrapper.
    /// </summary>
    public CardFactory(bool isWindows)
    {
        wrapper = new pcscWrapperLocal();
        context = wrapper.EstablishContext();
        watchContext = wrapper.EstablishContext();
        watcher = new Thread(Watch) { IsBackground = true, Name = "ReaderWatcher" };
        watcher.Start();
    }

    public event EventHandler<ReaderChangedArgs> ReaderChanged;

    public bool validContext => wrapper.IsValidContext(context, 0) != 0;

    public bool ReaderExists(string reader) => wrapper.ReaderExists(context, reader);

    public bool ReaderValidCard(string reader) => wrapper.ReaderValidCard(context, reader);

    public ReaderListItem[] ListReaders() =>
        (wrapper.ListReaders(context) ?? Array.Empty<string>())
            .Select(r => new ReaderListItem(r, !wrapper.ReaderEmpty(context, r), wrapper.ReaderValidCard(context, r)))
            .ToArray();

    public SmartCard Connect(string reader) => new SmartCard(wrapper, context, reader);

    /// <summary>
    /// Ends the watcher: releasing its context cancels its wait.
    /// </summary>
    public void StopThread()
    {
        stopped = true;
        wrapper.ReleaseContext(watchContext);
    }

    private void Watch()
    {
        while (!stopped)
        {
            readerChange[] changes;
            try
            {
                changes = wrapper.watchReaders(watchContext);
            }
            catch
            {
                changes = null;
            }
            if (stopped)
                return;
            if (changes == null)
            {
                // No reader yet, or the service is gone: look again a little later.
                Thread.Sleep(500);
                continue;
            }
            // Slot 0 is the PnP notification, not a reader.
            foreach (readerChange change in changes.Skip(1))
            {
                bool wasPresent = (change.OldState & readerChange.SCARD_STATE_PRESENT) != 0;
                bool isPresent = (change.NewState & readerChange.SCARD_STATE_PRESENT) != 0;
                if (wasPresent != isPresent)
                    ReaderChanged?.Invoke(this, new ReaderChangedArgs(change.Reader, !isPresent));
            }
        }
    }
}
