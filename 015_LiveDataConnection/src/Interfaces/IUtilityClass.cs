/*
 * Contract that UtilityClass implements and the model constructors call through: conversion
 * between a local DateTime and a FusoOrario id string, token and URI checks, and mapping of
 * timing, track or note states to a nullable TipoStatoSessioneLiveEnum.
 */
using System;
using LiveDataConnection.Model.Enumerations;
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Interfaces
{
    interface IUtilityClass
    {
        DateTime CustomToUniversalTime(DateTime dateTime, string fusoOrarioId);
        DateTime CustomToLocalTime(DateTime dateTime, string fusoOrarioId);
        bool IsTokenValid(string token);
        bool IsUriValid(string httpUri);
        TipoStatoSessioneLiveEnum? TipoStatoSessioneLiveDaClassifica(TipoStatoCronometraggioEnum tipoStatoCronometraggio, TipoStatoPistaEnum tipoStatoPista);
        TipoStatoSessioneLiveEnum? TipoStatoSessioneLiveDaNote(TipoStatoNotaEnum tipoStatoNota);
    }
}
