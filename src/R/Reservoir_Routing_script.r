# Reservoir routing screen: Modified Puls level-pool routing of each inflow hydrograph.
# Settings: Reservoir_Routing.Renviron. Log: outputDir/Reservoir_Routing.log

readRenviron("Reservoir_Routing.Renviron")
setting <- function(name) Sys.getenv(name)
outputDir <- setting("outputDir")
log.file <- file.path(outputDir, "Reservoir_Routing.log")
write.log <- function(...) cat(..., "\n", file = log.file, append = TRUE, sep = "")

# A table with a header row, separated by commas or semicolons.
read.curve <- function(file) {
  sep <- if (grepl(";", readLines(file, 1))) ";" else ","
  read.table(file, header = TRUE, sep = sep, check.names = FALSE, stringsAsFactors = FALSE)
}

tryCatch({
  method <- setting("Method")
  if (method != "Modified Puls") stop("Unknown routing method: ", method)
  crest <- as.numeric(setting("Height_Dam"))
  crest.length <- as.numeric(setting("Length_Dam"))
  coefficient <- as.numeric(setting("Coef_Discharge"))
  level0 <- as.numeric(setting("Initial_Level"))
  volume.curve <- read.curve(setting("Water_Level_Curve"))
  discharge.curves <- lapply(Filter(nzchar, c(setting("Discharge_Curve_1"), setting("Discharge_Curve_2"))), read.curve)
  hydrographs <- read.curve(setting("Hydrographs"))
  range.level <- range(volume.curve[[1]])
  if (is.na(level0) || level0 < range.level[1] || level0 > range.level[2]) {
    stop("The initial level ", setting("Initial_Level"), " is outside the water level curve (",
         range.level[1], " to ", range.level[2], ")")
  }

  storage <- function(h) approx(volume.curve[[1]], volume.curve[[2]], h)$y
  # Outflow: the discharge curves plus the overflow over the crest.
  outflow <- function(h) {
    q <- sum(sapply(discharge.curves, function(d) approx(d[[1]], d[[2]], h, rule = 2)$y))
    if (h > crest) q <- q + coefficient * crest.length * (h - crest)^1.5
    q
  }

  hours <- suppressWarnings(as.numeric(hydrographs[[1]]))
  if (anyNA(hours)) {
    hours <- as.numeric(difftime(as.POSIXct(hydrographs[[1]], tz = "UTC"),
                                 as.POSIXct(hydrographs[[1]][1], tz = "UTC"), units = "hours"))
  }
  dt <- diff(hours) * 3600
  pdf(file.path(outputDir, paste0(setting("Name_Dam"), "_Reservoir_Routing.pdf")))
  for (name in names(hydrographs)[-1]) {
    inflow <- as.numeric(hydrographs[[name]])
    level <- rep(level0, length(inflow))
    out <- rep(outflow(level0), length(inflow))
    for (k in seq_along(dt)) {
      # 2 S2 / dt + O2 = I1 + I2 + 2 S1 / dt - O1
      rhs <- inflow[k] + inflow[k + 1] + 2 * storage(level[k]) / dt[k] - out[k]
      f <- function(h) 2 * storage(h) / dt[k] + outflow(h) - rhs
      if (f(range.level[2]) < 0) stop("Hydrograph ", name, ": the level rises above the water level curve at hour ", hours[k + 1])
      level[k + 1] <- uniroot(f, range.level, tol = 1e-9)$root
      out[k + 1] <- outflow(level[k + 1])
    }
    routed <- data.frame(Time = hydrographs[[1]], Inflow = inflow, Level = signif(level, 8), Outflow = signif(out, 8))
    write.table(routed, file.path(outputDir, paste0(name, "_Routing.csv")), sep = ",", row.names = FALSE, quote = FALSE)
    matplot(hours, cbind(inflow, out), type = "l", lty = 1, col = c("blue", "red"), xlab = "Time [h]",
            ylab = "Discharge [m3/s]", main = paste(setting("Name_Dam"), "-", name))
    legend("topright", c("Inflow", "Outflow"), lty = 1, col = c("blue", "red"))
    write.log(name, ": peak inflow ", signif(max(inflow), 6), " m3/s, peak outflow ", signif(max(out), 6),
              " m3/s, highest level ", signif(max(level), 6), " m, crest overtopped: ",
              if (max(level) > crest) "yes" else "no")
  }
  dev.off()
  write.log("PROCESS COMPLETED")
}, error = function(e) {
  write.log("ERROR: ", conditionMessage(e))
  write.log("PROCESS STOPPED")
  quit(status = 1)
})
