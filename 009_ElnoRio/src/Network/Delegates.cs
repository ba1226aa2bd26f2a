/*
 * Internal callbacks pairing a sender with a Connect or Transfer event.
 */
namespace ElnoRio.Network {
    internal delegate void OnConnect(object sender, Connect e);
    internal delegate void OnTransfer(object sender, Transfer e);
}
