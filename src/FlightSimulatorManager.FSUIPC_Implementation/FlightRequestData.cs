/*
 * Wraps a single untyped, settable value behind the IFlightRequestData interface.
 */
using System;
using FlightSimulatorManager.Services;

namespace FlightSimulatorManager.FSUIPC_Implementation
{
    public class FlightRequestData : IFlightRequestData
    {
        public Object Value { get; set; }
    }
}
