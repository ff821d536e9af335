/*
 * Names three plans numbered 1 to 3; default(ePlano), which is 0, matches none.
 */
namespace Cyreren.Services.Model;

public enum ePlano
{
    Padrao = 1,
    Industria = 2,
    Omie = 3
}
