/*
 * Declares the COM contract of the gateway: iCommMethods lists the calls a COM host makes, and
 * iCommEvents is the source interface whose methods match the gateway's events by name so COM
 * clients can receive them. The fixed DispIds identify each member to late-bound callers, so
 * changing one breaks clients that use it.
 */
using System;
using System.Runtime.InteropServices;

namespace libScoreboard
{
    /// <summary>
    /// Dispatch-only, so event sinks are called through IDispatch using the DispIds below.
    /// </summary>
    [ComVisible(true)]
    [Guid("D2BDB336-F9B1-4442-8F6A-D78CE474C0F8"),
    InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface iCommEvents
    {
        /// <summary>
        /// Event DispIds run from 2010 to 2050, apart from the 1005 to 1130 range used by the
        /// methods.
        /// </summary>
        [DispId(2010)]
        void OnClientConnected(short TotalClientsConnected);

        [DispId(2020)]
        void OnClientDisconnected(short TotalClientsConnected);

        [DispId(2030)]
        void OnBeaconError(string ErrorMEssage);

        [DispId(2040)]
        void OnTCPError(int ErrorCode, string ErrorMEssage);

        [DispId(2050)]
        void OnUpdateConnectionCount(short TotalClientsConnected);
    }

    /// <summary>
    /// Has no InterfaceType attribute, so it takes the default dual form and can be called early-
    /// or late-bound.
    /// </summary>
    [Guid("2877C6BF-E985-4F58-AC18-DF5B73C81FBB")]
    [ComVisible(true)]
    public interface iCommMethods
    {
        /// <summary>
        /// Must be called first; it starts the TCP server and the beacon.
        /// </summary>
        [DispId(1005)]
        void ConnectScoreboard(
            short BroadcastPort,
            short ServerPort,
            string ComputerDesc);

        [DispId(1010)]
        bool IsConnected();

        [DispId(1020)]
        void SendScoredDive(
            string FirstName,
            string LastName,
            string TeamAbbr,
            string Teamname,
            string BoardLevel,
            short CurrentRound,
            string DiveNum,
            float DiveDD,
            string DiveDesc,            
            short DiverOrder,
            string PartnerFirstName,
            string PartnerLastName,
            float AwardJ1,
            float AwardJ2,
            float AwardJ3,
            float AwardJ4,
            float AwardJ5,
            float AwardJ6,
            float AwardJ7,
            float AwardJ8,
            float AwardJ9,
            float DiveTotal,
            float RunningTotal);

        [DispId(1030)]
        void SendDiverOnBoard(
            string FirstName,
            string LastName,
            string TeamAbbr,
            string Teamname,
            string BoardLevel,
            short CurrentRound,
            float CurrentScore,
            string DiveNum,
            float DiveDD,
            string DiveDesc,            
            short DiverOrder,
            string PartnerFirstName,
            string PartnerLastName);

        /// <summary>
        /// Start-list sequence: SetEventInfo, then AddStartListDiver for each diver, then
        /// SendStartList.
        /// </summary>
        [DispId(1040)]
        void SetEventInfo(
            string EventName,
            short NumRounds,
            short NumJudges,
            short NumJudgesToKeep,
            string BoardLevels);

        [DispId(1050)]
        void AddStartListDiver(
            string FirstName,
            string LastName,
            short DiverOrder,
            string TeamAbbr,
            string Teamname,
            string PartnerFirstname,
            string PartnerLastname,
            string DiverImage,
            string TeamImage);


        [DispId(1060)]
        void SendStartList();

        [DispId(1070)]
        void PauseProcess(short DurationInMil);

        /// <summary>
        /// Leaderboard sequence: InitializeLeaderboard, then AddLeaderboardDiver for each diver,
        /// then SendLeaderboard.
        /// </summary>
        [DispId(1080)]
        void InitializeLeaderboard(short CurrentRound);

        [DispId(1090)]
        void AddLeaderboardDiver(
            string FirstName,
            string LastName,
            string TeamAbbr,
            string TeamName,
            string PartnerFirstName,
            string PartnerLastName,
            float CurrentScore,
            short DiverOrder,
            short DiverRank,
            bool IsCut,
            bool DoveThisRound);

        [DispId(1100)]
        void Disconnect();

        [DispId(1110)]
        bool IsListening();
        
        [DispId(1120)]
        void SendLeaderboard();

        /// <summary>
        /// Returns the last JSON sent for LEADERBOARD, STARTLIST, SCOREDDIVE or NEXTDIVER.
        /// </summary>
        [DispId(1130)]
        string GetJSONData(string sType);
    }
}
