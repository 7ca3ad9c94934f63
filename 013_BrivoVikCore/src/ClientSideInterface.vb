Imports BrivoVik.Core.CS
Imports Websocket.Client
