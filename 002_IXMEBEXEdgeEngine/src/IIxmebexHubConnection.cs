using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using Microsoft.AspNet.SignalR.Client;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.Engine
{
    public interface IIxmebexHubConnection
    {
        CookieContainer ConnectionCookieContainer { get; }

        string ConnectionId { get; }

        ConnectionState ConnectionState { get; }

        IxmebexHostInfo IxmebexHostInfo { get; }

        DisconnectReasonCode? DisconnectionReason { get; set; }

        long InstanceCounter { get; }

        string InstanceLogDetail { get; }

        bool IsDisconnected { get; }

        DateTimeOffset LastConnectionStateChange { get; }

        DateTime? LastMessageReceived { get; set; }

        DateTimeOffset? LastReconnected { get; set; }

        Uri ServerConfigUrl { get; set; }

        string ServerVersion { get; set; }

        IxmebexHubConnection.TransportMethod? Transport { get; }

        IxmebexHubServerUri Url { get; }

        event EventHandler<string> OnConnected;
        event EventHandler<string> OnDisconnected;
        event EventHandler<HandshakeResponse> OnHandshakeResponse;
        event EventHandler<StateChange> OnStateChanged;

        Task ConnectAndHandshake(IIxmebexConfigFile configFile, bool activationRequired, CancellationToken cancellation);

        Task<IxmebexHubConnection.HubSendResult> DataValueScanned(DataValuePacket data);

        Task<IxmebexHubConnection.HubSendResult> DeviceConnectionUpdated(Device device);

        Task<IxmebexHubConnection.HubSendResult> DeviceRemoved(Device device);

        Task Disconnect(DisconnectReasonCode reason);

        Task Disconnect(DisconnectReasonCode reason, TimeSpan timeout);

        void Dispose();

        Task<IxmebexHubConnection.HubSendResult> FoundDevice(Device device);

        Task<IxmebexHubConnection.HubSendResult> LogMessage(string message);

        Task<IxmebexHubConnection.HubSendResult> MdsRequestedScanDeviceResult(Device device);

        Task<IxmebexHubConnection.HubSendResult> NetworkInfo(IxmebexNetworkInfo ixmebexNetworkInfo);

        Task<IxmebexHubConnection.HubSendResult> RemoteDeviceAdminStatus(BeamSessionStatus status);

        Task<IxmebexHubConnection.HubSendResult> SendHeartbeat(EdgeHeartbeatPacket heartbeat);

        Task<IxmebexHubConnection.HubSendResult> SendLogFileList(IEnumerable<EdgeFileMetadata> logFiles);

        Task<IxmebexHubConnection.HubSendResult> SendLogFileTransportError(IXMEBEX.Edge.Engine.Helpers.EdgeLogTransportError error);

        string ToString();

        Task<IxmebexHubConnection.HubSendResult> UninstallRequestResult(UninstallRequestResult result);

        Task<IxmebexHubConnection.HubSendResult> UpdateJamcStatus(HpJamcStatus hpJamcStatus);

        Task<IxmebexHubConnection.HubSendResult> UpdateManagedSoftware(IEnumerable<ManagedSoftware> managedSoftware);
    }
}
