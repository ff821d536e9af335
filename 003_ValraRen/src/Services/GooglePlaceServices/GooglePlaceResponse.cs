/*
 * Positional records model a place-details reply: one wrapper holding a single result that carries
 * identity, contact, opening-hours, photo-reference and address-component data.
 */
using System.Collections.Generic;
using ValraRen.Model;

namespace ValraRen.Services.GooglePlaceServices;

internal record GooglePlaceResponse(GooglePlaceResponseResult result);

/// <summary>
/// Phone, hours, website and photos are nullable, so code reading them must handle null; the other
/// fields are declared non-nullable.
/// </summary>
internal record GooglePlaceResponseResult(
    string name,
    string formatted_address,
    string business_status,
    string url,
    string? formatted_phone_number,
    OpeningHours? opening_hours,
    string? website,
    List<Photo>? photos,
    Model.GeoCodeResponse.address_component[] address_components
    );

internal record Photo(string photo_reference);

internal record OpeningHours(
    bool? open_now,
    List<string> weekday_text
    );
